' A WPF user control edits the input of four symbol sources: a file, a typed list, scanner
' settings or an option chain, with the mode fixed when the control is built. The constructor lays
' out the controls for that mode through DisplayFace(mode). When the base raises
' OnInputStateReady, the parameterless DisplayFace copies InputState into the controls while
' Isloading is set. Each control handler casts InputState to the input type of the current mode,
' writes the edited value, and calls UCSet_Changed_Call, which tells the form of the change unless
' loading is in progress. Button_Click picks a file with a start folder and filter that depend on
' the mode.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls

Public NotInheritable Class SymbolSelection_FromFile_UserControl
    Inherits Addin.SymbolSelectorUserControl

    Public Enum EnumInterface

        ''' <summary>
        ''' Use a file as a source of symbols
        ''' </summary>
        From_File

        ''' <summary>
        ''' Use a text list to configure symbols
        ''' </summary>
        From_List

        ''' <summary>
        ''' Use scanner source as symbols
        ''' </summary>
        From_Scanner


        ''' <summary>
        ''' Shows the option grid (symbol, call/put, date type, offset) in place of the file
        ''' controls, and reads SymbolSelection_FromOptionCreator_Input.
        ''' </summary>
        From_Option_OptionChain

    End Enum


    ''' <summary>
    ''' True only while DisplayFace() fills controls. This stops the change events raised by that
    ''' filling from calling NotifyFormChange.
    ''' </summary>
    Private Property Isloading As Boolean


    ''' <summary>
    ''' Set once in the constructor. InputState must be the input type that matches this mode, or
    ''' the CType casts in the handlers throw InvalidCastException.
    ''' </summary>
    Private mobj_enumInterface As EnumInterface

    Sub New(e As EnumInterface)
        InitializeComponent()
        mobj_enumInterface = e

        DisplayFace(e)

    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Dim ofd As New System.Windows.Forms.OpenFileDialog()

        Dim str_DefaultPath As String = [Assembly].GetEntryAssembly.Location

        ' Keeps the folder of the entry assembly. For example, ...\App\App.exe becomes ...\App,
        ' which then gets \Data\Common\Symbols\ appended.
        str_DefaultPath = str_DefaultPath.Substring(0, str_DefaultPath.LastIndexOf("\"))

        str_DefaultPath &= "\Data\Common\Symbols\"

        Select Case mobj_enumInterface
            Case EnumInterface.From_Scanner
                ' Scanner mode replaces the symbols folder with the application's scanner
                ' subdirectory.
                str_DefaultPath = MyBase.InputState.garleDor.SystemInfo.GetApplicationPathFolder(Addin.AddInSystemInfoApplication.EnumSubDirectory.Scanner)
        End Select


        ' If the folder cannot be created, the failure is ignored and the dialog still opens.
        If IO.Directory.Exists(str_DefaultPath) = False Then
            Try
                IO.Directory.CreateDirectory(str_DefaultPath)
            Catch ex As Exception

            End Try
        End If

        With ofd
            .InitialDirectory = str_DefaultPath
            .Multiselect = False
            .CheckFileExists = True

            ' Only the file and scanner modes set a filter, so the list mode's dialog shows no
            ' filter.
            Select Case mobj_enumInterface
                Case EnumInterface.From_File
                    .Filter = String.Format("Text File (*.{0})|*.{0}", "txt") &
                                          String.Format("|CSV File (*.{0})|*.{0}", "csv")
                Case EnumInterface.From_Scanner

                    .Filter = Tools.ToolSet.DialogFilterFromObject(New Addin.ScannerSetting)

            End Select

        End With


        If ofd.ShowDialog = System.Windows.Forms.DialogResult.OK Then

            Select Case mobj_enumInterface

                Case EnumInterface.From_List

                    ' Setting the text raises txtSymbolsList_TextChanged, which stores the
                    ' uppercased symbols into the input.
                    Me.txtSymbolsList.Text = UCase(IO.File.ReadAllText(ofd.FileName))

                Case EnumInterface.From_File
                    CType(MyBase.InputState, SymbolSelection_FromFile_Input).FilePath = ofd.FileName

                Case EnumInterface.From_Scanner
                    CType(MyBase.InputState, SymbolSelection_FromScanner_Input).LoadFile(ofd.FileName)
            End Select


            ' Refreshes the controls from the updated input, with Isloading set, so the path label
            ' shows the new file.
            DisplayFace()

        End If

        ' Runs even when the dialog was cancelled, so the form is notified either way.
        UCSet_Changed_Call()
    End Sub


    ''' <summary>
    ''' Every exception is swallowed. A failed cast or a null field leaves the controls partly
    ''' filled, but Isloading is still reset afterwards.
    ''' </summary>
    Private Sub DisplayFace() Handles MyBase.OnInputStateReady

        Isloading = True


        Try


            Select Case mobj_enumInterface

                Case EnumInterface.From_File
                    Me.LabelFilePath.Text = CType(Me.InputState, SymbolSelection_FromFile_Input).FilePath

                Case EnumInterface.From_List
                    txtSymbolsList.Text = UCase(CType(Me.InputState, SymbolSelection_FromList_Input).Symbols)

                Case EnumInterface.From_Scanner
                    Me.LabelFilePath.Text = CType(Me.InputState, SymbolSelection_FromScanner_Input).FilePath

                Case EnumInterface.From_Option_OptionChain
                    With CType(Me.InputState, SymbolSelection_FromOptionCreator_Input)
                        Me.Option_Symbol.Text = .Symbol
                        ' The combos are filled from the enum types by PopulateCombo, so the
                        ' enum's integer value is used directly as the list position.
                        Me.Option_CallPutType.SelectedIndex = CInt(.Option_Type)
                        Me.Option_TargetDateType.SelectedIndex = CInt(.Target_Date_Type)

                        Me.Option_Offset.Text = CStr(.Date_Offset_Increment)

                    End With


            End Select

        Catch ex As Exception

        End Try

        Isloading = False


    End Sub

    ''' <summary>
    ''' Only sets visibility and static text, because it runs in the constructor before InputState
    ''' exists.
    ''' </summary>
    Private Sub DisplayFace(A As EnumInterface)

        Me.LabelFilePath.Text = ""
        Me.labelInstructions.Text = "Locate file to load symbols from."

        Select Case A

            Case EnumInterface.From_List

                Me.txtSymbolsList.Visibility = Windows.Visibility.Visible
                Me.LabelFilePath.Visibility = Windows.Visibility.Hidden


            Case EnumInterface.From_File

                Me.txtSymbolsList.Visibility = Windows.Visibility.Hidden
                Me.LabelFilePath.Visibility = Windows.Visibility.Visible


            Case EnumInterface.From_Scanner

                Me.labelInstructions.Text = "Locate stock scanner settings to use."

                Me.txtSymbolsList.Visibility = Windows.Visibility.Hidden
                Me.LabelFilePath.Visibility = Windows.Visibility.Visible


            Case EnumInterface.From_Option_OptionChain

                Me.PopulateCombo()

        End Select

        ' The file grid and the option grid are mutually exclusive: exactly one is visible in each
        ' mode.
        Me.GridFileOperation.Visibility = If(A = EnumInterface.From_Option_OptionChain, Windows.Visibility.Hidden, Windows.Visibility.Visible)

        Me.GridOptions.Visibility = If(A = EnumInterface.From_Option_OptionChain, Windows.Visibility.Visible, Windows.Visibility.Hidden)

    End Sub


    Private Sub txtSymbolsList_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSymbolsList.TextChanged

        If MyBase.InputState IsNot Nothing Then
            ' Only the stored value is uppercased, and the text box keeps what the user typed.
            CType(MyBase.InputState, SymbolSelection_FromList_Input).Symbols = UCase(txtSymbolsList.Text)
        End If

        UCSet_Changed_Call()

    End Sub

    Private Sub Option_Symbol_TextChanged(sender As Object, e As TextChangedEventArgs) Handles Option_Symbol.TextChanged

        If MyBase.InputState IsNot Nothing Then
            CType(MyBase.InputState, SymbolSelection_FromOptionCreator_Input).Symbol = UCase(Option_Symbol.Text)

        End If

        UCSet_Changed_Call()
    End Sub

    Private Sub PopulateCombo()


        DataHelper.PopulateDrop(Me.Option_CallPutType, GetType(Enums.EnumOptionCallPut))


        DataHelper.PopulateDrop(Me.Option_TargetDateType, GetType(SymbolSelection_FromOptionCreator_Input.EnumOptionDateOffestUnit))


    End Sub

    Private Sub Option_CallPutType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Option_CallPutType.SelectionChanged

        If MyBase.InputState IsNot Nothing Then
            ' Converts the list position back to the enum, relying on the same order PopulateDrop
            ' used.
            CType(MyBase.InputState, SymbolSelection_FromOptionCreator_Input).Option_Type = CType(Option_CallPutType.SelectedIndex, Enums.EnumOptionCallPut)
        End If

        UCSet_Changed_Call()
    End Sub


    Private Sub Option_TargetDateType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Option_TargetDateType.SelectionChanged

        If MyBase.InputState IsNot Nothing Then
            CType(MyBase.InputState, SymbolSelection_FromOptionCreator_Input).Target_Date_Type = CType(Option_TargetDateType.SelectedIndex, SymbolSelection_FromOptionCreator_Input.EnumOptionDateOffestUnit)
        End If

        UCSet_Changed_Call()
    End Sub

    Private Sub UCSet_Changed_Call()
        ' Every handler routes through here, so form notifications are suppressed for as long as
        ' DisplayFace is loading values.
        If Isloading = False Then Me.NotifyFormChange()
    End Sub

    Private Sub Option_Offset_SelectionChanged(sender As Object, e As RoutedEventArgs) Handles Option_Offset.SelectionChanged
        ' Non-numeric text leaves the stored offset unchanged, yet the form is still notified
        ' below.
        If MyBase.InputState IsNot Nothing AndAlso IsNumeric(Option_Offset.Text) Then
            CType(MyBase.InputState, SymbolSelection_FromOptionCreator_Input).Date_Offset_Increment = CInt(Option_Offset.Text)
        End If

        UCSet_Changed_Call()

    End Sub
End Class
