' A WPF control that opens a modal ConditionDialog for editing market condition settings, and
' shows an indicator image and tooltip that summarize validation problems. OpenDialog asks
' handlers whether to proceed and for a subtitle, restores the dialog's geometry and layout, and
' raises OnSetConditions so handlers can fill the dialog's Conditions dictionary. If the dialog is
' accepted, it refreshes the indicator and hands the conditions back through
' OnLoadConditionsBackIn; otherwise it raises OnCancelled. Either way, the dialog's geometry and
' layout XML are stored in CondtionWindow and WIndowstate. LoadLayout and SaveLayout copy those
' two strings to and from a host XElement.
Imports garleDor.Abstracts
Imports garleDor.Core
Imports garleDor.Tools
Imports System.Xml.Linq
Imports System.Windows
Imports System.Windows.Data
Imports System.IO
Imports System.Globalization
Imports A

Public NotInheritable Class ConditionSelector
    Implements garleDor.Interfaces.ILayout
    Implements System.IDisposable

#Region " Members "
    Dim bld As New CollectionViewSource

    Dim WithEvents ConditionApp As ConditionApplication
    ''' <summary>
    ''' Copied onto the dialog each time OpenDialog runs.
    ''' </summary>
    Property AppendOptimizationControls As Boolean
#End Region

#Region " Events "
    ''' <summary>
    ''' Passed ByRef so a handler can supply text that OpenDialog appends to the dialog title after
    ''' " - ".
    ''' </summary>
    Event OnSetFormSubTitle(ByRef e As String)
    Event OnSetConditions(ByVal e As Dictionary(Of String, MarketConditionSettingReference))
    Event OnLoadConditionsBackIn(dictionary As Dictionary(Of String, MarketConditionSettingReference))
    Private needsdispose As Boolean
    ''' <summary>
    ''' A handler that sets Cancel to True stops OpenDialog before any dialog is created.
    ''' </summary>
    Event OnBeforeSetConditions(ByRef Cancel As Boolean)
    Event OnCancelled()
    Event OnFormClosed()
    Event OnSetConditionIndicator(q As Errors, iHasConditions As Boolean)
#End Region

#Region " Shared event handlers "

#End Region

#Region " Form events "

    Sub New()
        MyBase.New()
        Me.InitializeComponent()
        ClearIndicator()
    End Sub

    ''' <summary>
    ''' needsdispose marks that disposal has run, so a second call skips releasing ConditionApp.
    ''' </summary>
    Protected Sub Dispose(disposing As Boolean)
        If Not needsdispose Then
            If disposing Then
                ConditionApp = Nothing
            End If
        End If

        needsdispose = True
    End Sub
    Sub Dispose() Implements System.IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region " Private event handlers "
    Private Sub btnManageCOnditions_Click(sender As Object, e As RoutedEventArgs) Handles btnManageCOnditions.Click
        OpenDialog()
    End Sub

    Sub OpenDialog()

        Dim cancel As Boolean = False
        RaiseEvent OnBeforeSetConditions(cancel) : If cancel Then Return
        Dim subTitle As String = ""
        RaiseEvent OnSetFormSubTitle(subTitle)

        Dim cnd As New ConditionDialog
        ' Starts from a new empty WindowState element. A saved WIndowstate string replaces it when
        ' it parses, and parse errors are ignored so the default element is kept.
        Dim stateElement As XElement = SuperSubBaseAbstract.CreateNewByName("WindowState")
        If WIndowstate <> Nothing Then
            Try
                stateElement = XDocument.Load(New StringReader(WIndowstate)).FirstNode
            Catch ex As Exception

            End Try

        End If
        With cnd
            .MinWidth = 500
            .MinHeight = 400
            .Title = .Title & If(subTitle = Nothing, "", " - " & subTitle)

            .Master = MasterHolder.GetMaster
            Try
                ' CondtionWindow holds "width,height,top,left[,splitter]" in invariant culture, so
                ' "800,600,120,40,250" gives Width 800, Height 600, Top 120, Left 40 and
                ' SplitterHeight 250. With "800,600", Width and Height are set before index 2
                ' throws, and the Catch then centers the window.
                If CondtionWindow = Nothing Then
                    .WindowStartupLocation = WindowStartupLocation.CenterOwner
                Else
                    .WindowStartupLocation = WindowStartupLocation.Manual
                    .Width = Convert.ToDouble(CondtionWindow.Split(",")(0), CultureInfo.InvariantCulture)
                    .Height = Convert.ToDouble(CondtionWindow.Split(",")(1), CultureInfo.InvariantCulture)
                    .Top = Convert.ToDouble(CondtionWindow.Split(",")(2), CultureInfo.InvariantCulture)
                    .Left = Convert.ToDouble(CondtionWindow.Split(",")(3), CultureInfo.InvariantCulture)
                    ' The splitter field is optional, so four-part strings still load.
                    If CondtionWindow.Split(",").Length > 4 Then
                        .SplitterHeight = Convert.ToDouble(CondtionWindow.Split(",")(4), CultureInfo.InvariantCulture)
                    End If

                End If
            Catch
                .WindowStartupLocation = WindowStartupLocation.CenterOwner
            End Try

            .AppendOptimizationControls = AppendOptimizationControls
            .ResizeMode = ResizeMode.CanResize
            .WindowStyle = WindowStyle.ToolWindow
            .Topmost = False
            .LoadLayout(stateElement)
        End With
        ' Runs after the saved size and position are applied, so the geometry it acts on is the
        ' restored one.
        cnd.EnsureVisible()
        ' Handlers fill cnd.Conditions here, before ConditionsLoaded is called on the dialog.
        RaiseEvent OnSetConditions(cnd.Conditions)
        cnd.ConditionsLoaded()


        ' ShowDialog returns a nullable Boolean, and only True counts as accepted. False or
        ' Nothing takes the cancel branch.
        If cnd.ShowDialog Then
            SetConditionIndicator(cnd.Conditions)
            RaiseEvent OnLoadConditionsBackIn(cnd.Conditions)

        Else
            RaiseEvent OnCancelled()
        End If
        ' Geometry is saved whether the dialog was accepted or cancelled, in the same comma format
        ' that OpenDialog parses.
        CondtionWindow = Convert.ToString(cnd.Width, CultureInfo.InvariantCulture) & "," & Convert.ToString(cnd.Height, CultureInfo.InvariantCulture) & "," & Convert.ToString(cnd.Top, CultureInfo.InvariantCulture) & "," & Convert.ToString(cnd.Left, CultureInfo.InvariantCulture) & "," & Convert.ToString(cnd.SplitterHeight, CultureInfo.InvariantCulture)
        stateElement = SuperSubBaseAbstract.CreateNewByName("WindowState")
        cnd.SaveLayout(stateElement)
        WIndowstate = stateElement.ToString

        RaiseEvent OnFormClosed()

    End Sub

    Property Tip As String
        Get
            ' This is the same text that ClearIndicator and SetConditionIndicator overwrite, so a
            ' Tip value lasts only until the next indicator update.
            Return ToolTip1Text.Text
        End Get
        Set(value As String)
            ToolTip1Text.Text = value
        End Set
    End Property

#End Region

#Region " Public methods "

    ''' <summary>
    ''' Restores the neutral look: the hint text and a faded image at 0.25 opacity. Exceptions, such
    ''' as an image that fails to load, are swallowed.
    ''' </summary>
    Friend Sub ClearIndicator()
        Try
            ToolTip1.Visibility = Visibility.Visible
            ToolTip1Text.Text = "Click here to add/modify order strategies."
            ImageIndicator.Opacity = 0.25
            ImageIndicator.Source = ToolSet.GetImage("Conditions_Manager_32.png")

        Catch ex As Exception

        End Try
    End Sub

    Private Function HasAdvancedCriteria(Clist As Dictionary(Of String, MarketConditionSettingReference)) As Boolean
        ' True when at least one entry has a strategy with RealCount above zero. An empty
        ' dictionary gives False.
        Return Clist.Where(Function(j) (j.Value.Strategy IsNot Nothing AndAlso j.Value.Strategy.RealCount > 0)).Any
    End Function

    ''' <summary>
    ''' When iHasConditions is False, only the cleared state remains, but the event is still raised.
    ''' </summary>
    Friend Sub SetConditionIndicator(q As Errors, iHasConditions As Boolean)
        ClearIndicator()
        If iHasConditions Then
            If q.HasErrors Then
                Dim ix = 0
                For Each itm In q
                    ix += 1
                    ' The hint text from ClearIndicator is never empty at this point, so numbered
                    ' problems are appended on new lines below it.
                    If ToolTip1Text.Text <> Nothing Then
                        ToolTip1Text.Text &= Environment.NewLine
                    End If
                    ToolTip1Text.Text &= ix & ". - " & itm.Problem
                    ' The exit happens after the seventh item, so ten errors show as items 1 to 7
                    ' only.
                    If ix > 6 Then Exit For
                Next
                ToolTip1.Visibility = Visibility.Visible
                ImageIndicator.Source = ToolSet.GetImage("warning_16.png")
                ImageIndicator.Opacity = 1
            Else
                ToolTip1Text.Text = "All order condition(s) are valid!"
                ToolTip1.Visibility = Visibility.Visible
                ImageIndicator.Source = ToolSet.GetImage("Conditions_Manager_32.png")
                ImageIndicator.Opacity = 1
            End If
        End If
        RaiseEvent OnSetConditionIndicator(q, iHasConditions)
    End Sub

    Friend Sub SetConditionIndicator(c As MarketCondition)
        ClearIndicator()
        If c IsNot Nothing Then
            ' Validates first so that c.Errors reflects the current state. A null condition leaves
            ' the cleared indicator and raises no event.
            c.IsValid(True)
            SetConditionIndicator(c.Errors, c.HasConditions)

        End If

    End Sub

    Friend Sub SetConditionIndicator(Clist As Dictionary(Of String, MarketConditionSettingReference))
        ClearIndicator()

        ' Returns without raising OnSetConditionIndicator when no strategy has a positive
        ' RealCount.
        If Not HasAdvancedCriteria(Clist) Then Return

        Dim q As New Errors
        ' Collects errors from every non-null strategy that fails IsValid(True), including those
        ' with RealCount zero. True is then passed so the "valid" state shows when nothing failed.
        Clist.Where(Function(j) (j.Value.Strategy IsNot Nothing)).ToList.ForEach(Sub(u As KeyValuePair(Of String, MarketConditionSettingReference))
                                                                                     If Not u.Value.Strategy.IsValid(True) Then
                                                                                         q.AddRange(u.Value.Strategy.Errors)
                                                                                     End If
                                                                                 End Sub)
        SetConditionIndicator(q, True)

    End Sub

#End Region

#Region " Layout "
    Sub LoadLayout(e As System.Xml.Linq.XElement) Implements garleDor.Interfaces.ILayout.LoadLayout
        ' A missing attribute yields Nothing, so OpenDialog centers the dialog and uses the
        ' default window state.
        CondtionWindow = SuperSubBaseAbstract.LoadAttributeShared(e, "CondtionWindow", Nothing)
        WIndowstate = SuperSubBaseAbstract.LoadAttributeShared(e, "WIndowstate", Nothing)

    End Sub
    Sub SaveLayout(e As System.Xml.Linq.XElement) Implements garleDor.Interfaces.ILayout.SaveLayout
        SuperSubBaseAbstract.SaveAttributeShared(e, "CondtionWindow", CondtionWindow)
        SuperSubBaseAbstract.SaveAttributeShared(e, "WIndowstate", WIndowstate)

    End Sub
    ''' <summary>
    ''' These strings are shared by OpenDialog and the layout methods, and they persist between
    ''' dialog openings.
    ''' </summary>
    Dim CondtionWindow As String
    Dim WIndowstate As String

#End Region

End Class
