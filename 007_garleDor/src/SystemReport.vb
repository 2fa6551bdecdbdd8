' Provides a fixed-size diagnostics window whose buttons export platform state to an XML file the
' user chooses, or clear the event log. Every export button calls SaveReport with one
' EnumReportType value. SaveReport asks for a path, builds an XElement tree from the matching
' monitor or data source, strips the type prefix, writes the text and offers to open the file. The
' add-in info and window setup are built lazily and cached in private fields, and the info takes
' its title from the window setup.
Imports System.Windows
Imports System.Windows.Media

Imports garleDor.ION_DataProvider
Imports System.Xml
Imports garleDor.Data

Public NotInheritable Class SystemReport
    Inherits garleDor.Addin.AddInPlatformWindow
#Region " Constructors & Custom Variables "

    Private _AddinInfo As garleDor.Addin.AddinClassInfo
    Private _AddInWindowSetup As Abstracts.WindowsSetup

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#End Region

#Region " Place your Addin Variables Here "

#End Region

#Region " MUST OVERRIDE PROPERTIES "
 
    ' This is a MUST OVERRIDE Proproerty.
    Public Overrides ReadOnly Property Icon() As ImageSource
        Get
            ' A new ImageSource is decoded from the resource path on each read, and nothing is
            ' cached.
            Return _
                CType(New ImageSourceConverter().ConvertFromString("/Resources/Graphics/Tester.png"), ImageSource)
        End Get
    End Property

    ' This is a MUST OVERRIDE Proproerty.
    Public Overrides ReadOnly Property AddinInfo() As garleDor.Addin.AddinClassInfo
        Get
            If _AddinInfo Is Nothing Then
                _AddinInfo = New garleDor.Addin.AddinClassInfo
                With _AddinInfo
                    .UniqueGUID = "99037A45-3550-43AA-YU98-789F65FCC756"
                    ' Reading WindowSetup here creates the cached window setup if it does not
                    ' exist yet, so the two titles always match.
                    .Title = Windowsetup.Title
                    .AddinType = Global.garleDor.Addin.AddinClassInfo.EnumAddinType.Win_Form

                End With
            End If
            Return _AddinInfo

        End Get
    End Property

    Public Overrides ReadOnly Property WindowSetup() As Abstracts.WindowsSetup
        Get
            If _AddInWindowSetup Is Nothing Then
                _AddInWindowSetup = New Abstracts.WindowsSetup
                With _AddInWindowSetup
                    .Width = 300
                    .Height = 300
                    .MinHeight = 300
                    .MinWidth = 300
                    .CanResize = False
                    .SavesToLayout = True
                    .Title = "System Report"
                    ' Asks the platform to allow a single instance of this window per layout view.
                    .AllowOnlyOnePerLayoutView = True
                    .ItemGUID = "DEC2763D-56C3-4ECC-BAA4-DE44DB8E8E7E"
                End With
            End If
            Return _AddInWindowSetup
        End Get
    End Property

#End Region

#Region " Some dev specific code "

    '  Place your code here.

#End Region


#Region " Helper Functions "

    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click
        SaveReport(EnumReportType.System_Data_Report)
    End Sub


    Public Enum EnumReportType
        System_Data_Report
        System_Event_Log
        Dump_Chart_data
        Dump_Quotes_data
    End Enum

    ''' <summary>
    ''' Exports one report type. Nothing is written and no message is shown unless the dialog
    ''' returns OK, and the dialog is disposed either way.
    ''' </summary>
    Public Sub SaveReport(ByVal e As EnumReportType)

        Dim sfd = New Forms.SaveFileDialog
        ' Expands to the filter "XML File (*.XML)|*.XML".
        sfd.Filter = String.Format("{0} File (*.{0})|*.{0}", "XML")

        Dim sReport As String
        If sfd.ShowDialog = Forms.DialogResult.OK Then


            ' Each branch ends with sReport holding the full XML text, and the four cases cover
            ' every EnumReportType value.
            Select Case e
                Case EnumReportType.System_Event_Log

                    Dim xReport As XElement

                    With garleDor.Monitor.GetLAllLogEvents

                        ' An Information log event with the text "Root" serves as the root
                        ' element, and each logged event's own Save output is appended beneath it.
                        xReport = New Abstracts.LogEvent(Abstracts.LogEvent.EnumLogType.Information, "Root").Save
                        .Data.ForEach(Sub(p) xReport.Add(p.Save))
                        ' Strips the namespace prefix from type names in the XML, e.g.
                        ' "garleDor.Abstracts.LogEvent" becomes "LogEvent". The same stripping is
                        ' done for every report type.
                        sReport = xReport.ToString.Replace("garleDor.Abstracts.", "")

                    End With


                Case EnumReportType.System_Data_Report
                    ' DirectCast throws if the summary's Data is not a SystemStateReportItem. This
                    ' happens before the Try block, so such an error is not reported through the
                    ' message box below.
                    sReport = DirectCast(garleDor.Monitor.GetSystemStateSummary.Data, Abstracts.SystemStateReportItem) _
                        .Save.ToString.Replace("garleDor.Abstracts.", "")

                Case EnumReportType.Dump_Chart_data
                    ' Chart and quote dumps share one shape: a named container element with each
                    ' item's Save output added as a child.
                    Dim xReport = Abstracts.SuperSubBaseAbstract.CreateNewByName("Charts")
                    garleDor.Data.GetAllChartData.ForEach(Sub(p) xReport.Add(p.Save))
                    sReport = xReport.ToString.Replace("garleDor.Abstracts.", "")

                Case EnumReportType.Dump_Quotes_data
                    Dim xReport = Abstracts.SuperSubBaseAbstract.CreateNewByName("Quotes")
                    garleDor.Data.GetAllQuotesData.ForEach(Sub(p) xReport.Add(p.Save))
                    sReport = xReport.ToString.Replace("garleDor.Abstracts.", "")
            End Select


            ' Write or open failures are caught and shown with the exception message instead of
            ' leaving the click handler.
            Try
                IO.File.WriteAllText(sfd.FileName, sReport)
                ' The enum name with underscores turned into spaces labels the message, e.g.
                ' Dump_Quotes_data gives "Dump Quotes data Saved!".
                If MessageBox.Show(String.Format("{0} Saved!", e.ToString.Replace("_", " ")) & ControlChars.CrLf &
                                   ControlChars.CrLf & "Do you want to open the file?", "Export", MessageBoxButton.YesNo) =
                    MessageBoxResult.Yes Then
                    Process.Start(sfd.FileName)
                End If
            Catch ex As Exception
                MessageBox.Show(String.Format("{0} Not Saved! Errors : {1}", e.ToString.Replace("_", " "), ex.Message))
            End Try

        End If

        sfd.Dispose()
    End Sub

    Private Sub Button2_Click(sender As Object, e As RoutedEventArgs) Handles Button2.Click

        SaveReport(EnumReportType.System_Event_Log)

    End Sub

    Private Sub Button3_Click(sender As Object, e As RoutedEventArgs) Handles Button3.Click
        ' Clears the event log at once with no confirmation, so a later System_Event_Log export
        ' holds only events logged after this.
        garleDor.Monitor.ClearLogEvents()

        MessageBox.Show("Events Cleared!")
    End Sub

    Private Sub Button1_Copy_Click(sender As Object, e As RoutedEventArgs) Handles Button1_Copy.Click
        SaveReport(EnumReportType.Dump_Chart_data)
    End Sub

    Private Sub Button1_Copy1_Click(sender As Object, e As RoutedEventArgs) Handles Button1_Copy1.Click
        SaveReport(EnumReportType.Dump_Quotes_data)
    End Sub

#End Region

#Region " Open/Close functions "

#End Region

#Region " Generic Window Events Handling Here "

#End Region
End Class
