' Holds the user's choices for exporting a back test: output folder, packaging mode, data and
' image formats, and which parts to export. A DataForm edits these choices, and its action button
' picks Path through a folder browser. StartUp must run before files are written: it redirects
' Path to a dated subfolder or a temporary zip folder, and it may replace Base_Name with the back
' test's title. Complete runs after the files are written: for zip modes it archives the temporary
' folder next to itself, deletes that folder, points Path at the parent and may open it. Dispose
' only drops the back-test references.
Imports System.ComponentModel
Imports System.IO.Compression
Imports System.Windows.Forms
Imports garleDor.Attributes
Imports garleDor.Interfaces
Imports garleDor.Tools
Imports garleDor.Tools.ExtensionsManager
Imports garleDor.Tools.Export
Imports garleDor.Tools.ToolSet

<Serializable(), Bindable(True)>
Public Class BackTestExportConfiguration
    Inherits Abstracts.BaseAbstract
    Implements IDataformSupportActionButtonResponse
    Implements IDisposable


    Friend BackTestRun As Abstracts.BackTestRun
    Friend BackTest As Abstracts.BackTest
    Friend Route As BackTestingStatus.EnumRoute

    Friend BackTestApp As Core.BackTestApplication
    Friend BackTestStatus As BackTestingStatus


    Property Base_Name As String = "My Strategy"

    ''' <summary>
    ''' The button is answered by ProcessActionButton through IDataformSupportActionButtonResponse.
    ''' </summary>
    <ActionButtonAttribute(ToolTip:="Set Folder Path for output")> _
    Property Path As String
        Get
            Return _Path
        End Get
        Set(value As String)
            _Path = value
            ' Raised on every set, so a bound form also shows paths that StartUp or the folder
            ' browser write.
            NotifyChange("Path")
        End Set
    End Property

    ''' <summary>
    ''' Final_Output decides both how SetupPathForSpecialTypes rewrites Path and what Complete does
    ''' once the files are written.
    ''' </summary>
    <FormSeparator("Output")> Property Final_Output As EnumOutputType
    Enum EnumOutputType
        Individual_Files
        Individual_Files_Dated_Folder
        Zip_File
        Zip_File_Dated
    End Enum



    Property Data_Output As ExportFormats
    Property Image_Output As ToolSet.EnumImageType

    <FormSeparator("Export Task")> Property Export_Order As Boolean = True
    Property Export_BackTest_Settings As Boolean = True
    Property Export_Trade_Summary As Boolean = True
    Property Export_Image_Snap_Shot As Boolean = True
    Property Export_Statistics As Boolean = True

    <FormSeparator("Options")> Property Open_Folder_Location_When_Complete As Boolean = True
    Property Override_Basename_With_Strategy_Title As Boolean = True

    Public Overrides Function IsValid() As Boolean
        ' Errors is cleared first, so repeated validation does not pile up stale messages.
        Errors.Clear()

        If String.IsNullOrEmpty(Base_Name) Then
            Errors.Add("Base name is empty.")
        End If

        If String.IsNullOrEmpty(Path) Then
            Errors.Add("Path is empty.")
        End If

        Return Not Errors.HasErrors()
    End Function

    Private disposedValue As Boolean 'To detect redundant calls
    ''' <summary>
    ''' Zip modes write into this subfolder of the chosen path, then archive it and delete it whole.
    ''' </summary>
    Private TempZipFolder As String = "__TempZipFolder"

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                BackTestRun = Nothing
                BackTest = Nothing
                BackTestApp = Nothing
                BackTestStatus = Nothing
            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub


    Sub StartUp()
        SetupPathForSpecialTypes()
        ' This runs after the path setup, so a dated folder is named from the Base_Name held
        ' before the override, while zip names built later in Complete use the title. If the
        ' override is on, BackTest must be set.
        If Override_Basename_With_Strategy_Title Then Base_Name = BackTest.Title
    End Sub

    Friend Sub Complete()
        Try

            Select Case Final_Output
                ' The individual-file modes need no finishing step; the files stay where they were
                ' written.
                Case EnumOutputType.Individual_Files

                Case EnumOutputType.Individual_Files_Dated_Folder

                Case EnumOutputType.Zip_File

                    If IO.Directory.Exists(Me.Path) Then
                        Dim folder = New IO.DirectoryInfo(Me.Path)

                        ' For example, Path C:\Out\__TempZipFolder with Base_Name Trend gives
                        ' C:\Out\Trend.zip. CreateFromDirectory throws if that zip already exists,
                        ' so the temporary folder is left in place.
                        ZipFile.CreateFromDirectory(Me.Path, IO.Path.Combine(folder.Parent.FullName, Base_Name & ".zip"))
                        IO.Directory.Delete(Me.Path, True)
                        Me.Path = folder.Parent.FullName
                    End If

                Case EnumOutputType.Zip_File_Dated
                    If IO.Directory.Exists(Me.Path) Then
                        Dim folder = New IO.DirectoryInfo(Me.Path)

                        ' The timestamp is taken when Complete runs, not when StartUp did, so it
                        ' can differ from the moment the export began.
                        ZipFile.CreateFromDirectory(Me.Path, IO.Path.Combine(folder.Parent.FullName, Me.BuildBaseName & ".zip"))

                        IO.Directory.Delete(Me.Path, True)
                        Me.Path = folder.Parent.FullName

                    End If

            End Select
        Catch ex As Exception
            ' Passed on so the export is reported as failed; the temporary folder keeps the files.
            Throw
        End Try

        Try
            ' Failure to open the folder is ignored, so the export is not reported as failed
            ' because of it.
            If Open_Folder_Location_When_Complete Then Process.Start(Me.Path)
        Catch ex As Exception

        End Try
    End Sub

    Friend Sub SetupPathForSpecialTypes()

        Select Case Final_Output
            Case EnumOutputType.Individual_Files

            Case EnumOutputType.Individual_Files_Dated_Folder
                ' Path is rewritten in place, for example C:\Out becomes C:\Out\Trend followed by
                ' a yyyy_MM_dd_HH_mm_ss stamp. Each further call nests one more level, so it is
                ' called once per export.
                Path = IO.Path.Combine(Me.Path, BuildBaseName)

            Case EnumOutputType.Zip_File
                Path = IO.Path.Combine(Me.Path, TempZipFolder)

            Case EnumOutputType.Zip_File_Dated
                Path = IO.Path.Combine(Me.Path, TempZipFolder)

        End Select

        Try
            ' Errors creating the folder are ignored here.
            If Not IO.Directory.Exists(Me.Path) Then IO.Directory.CreateDirectory(Me.Path)
        Catch ex As Exception
        End Try

    End Sub

    Private Function BuildBaseName() As String
        ' The stamp has one-second resolution, so two names built within the same second are
        ' identical.
        Return Base_Name & " " & Date.Now.ToString("yyyy_MM_dd_HH_mm_ss")
    End Function
    Private _Path As String

    Sub ProcessActionButton(PropertyName As String) Implements IDataformSupportActionButtonResponse.ProcessActionButton
        Dim fileDialog = New FolderBrowserDialog
        If fileDialog.ShowDialog = DialogResult.OK Then
            ' Cancelling the browser leaves Path unchanged. Assigning through the property raises
            ' the change notice.
            Path = fileDialog.SelectedPath
        End If
        fileDialog = Nothing
    End Sub
End Class
