Namespace Addin

    ''' <summary>
    ''' The program's system services for add-ins (e.garleDor.SystemInfo): its folders, its add-in
    ''' folders, ping and the watching of script files.
    ''' </summary>
    Public Class AddInSystemInfoApplication : Inherits AddInApplicationBase : Implements Interfaces.IAddInSystemInfoInterface, Interfaces.LinxSystemInfo

        ''' <summary>
        ''' The program's folders. The program places them by number: 0 to 2, 7 to 9, 11, 12, 14 and
        ''' 16 to 19 are common to every broker, 13 and 22 sit in the program's folder, the others are
        ''' kept per broker. Numbers are part of the saved layout: don't renumber.
        ''' </summary>
        Public Enum EnumSubDirectory
            Workspaces_Layout = 0
            Import_Export = 1
            FormDefaultSetting = 2
            Charts = 3
            OHLC_QUOTES = 4
            AppDatabases = 5
            Orders = 6
            Common_Setting = 7
            Scriptings = 8
            StrategyCenter = 9
            Reports = 10
            InstalledAddinDlls = 11
            Sound = 12
            DEBUG = 13
            NetworksData = 14
            Options = 15
            GarleDorAppDataNews = 16
            Config = 17
            Layout = 18
            AddinUserDataViewsOrder = 19
            Scanner = 20
            ScannerSettings = 21
            Process_Dir = 22
            OnDemandDataProvider = 23
            SentimentAccount = 24
            ALERTS = 25
            CREATE_IF_NOT_EXIST_BackTests = 26
            EventLogs = 27
        End Enum

        Public Sub New()
        End Sub

        Public Sub New(Master As Object)
            MyBase.New(Master)
        End Sub

        Protected Overrides ReadOnly Property ApplicationName As String
            Get
                Return "SystemInfo"
            End Get
        End Property

        Private ReadOnly Property Contract As Interfaces.IAddInSystemInfoInterface
            Get
                Return CType(Host, Interfaces.IAddInSystemInfoInterface)
            End Get
        End Property

        Public Function GetAddinDllPaths() As Response.GenericResponse(Of List(Of String)) Implements Interfaces.IAddInSystemInfoInterface.GetAddinDllPaths, Interfaces.LinxSystemInfo.GetAddinDllPaths
            Return Contract.GetAddinDllPaths()
        End Function

        Public Function Ping() As Response.BasicResponse Implements Interfaces.IAddInSystemInfoInterface.Ping, Interfaces.LinxSystemInfo.Ping
            Return Contract.Ping()
        End Function

        Public Function GetApplicationPathFolder(e As EnumSubDirectory) As String Implements Interfaces.IAddInSystemInfoInterface.GetApplicationPathFolder
            Return Contract.GetApplicationPathFolder(e)
        End Function

        Public Function GetWatchFileStart(OwnerGUID As String, f As IO.FileInfo) As IOUtil.ScriptFileWatcherReferenence Implements Interfaces.IAddInSystemInfoInterface.GetWatchFileStart
            Return Contract.GetWatchFileStart(OwnerGUID, f)
        End Function

        Public Function WatchFileStart(OwnerGUID As String, f As IO.FileInfo) As Response.BasicResponse Implements Interfaces.IAddInSystemInfoInterface.WatchFileStart
            Return Contract.WatchFileStart(OwnerGUID, f)
        End Function

        Public Function WatchFileStop(OwnerGUID As String, f As IO.FileInfo) As Response.BasicResponse Implements Interfaces.IAddInSystemInfoInterface.WatchFileStop
            Return Contract.WatchFileStop(OwnerGUID, f)
        End Function

        Public Function WatchFileExist(OwnerGUID As String, f As IO.FileInfo) As Boolean Implements Interfaces.IAddInSystemInfoInterface.WatchFileExist
            Return Contract.WatchFileExist(OwnerGUID, f)
        End Function

        Public Function WatchFileChanged(OwnerGUID As String, f As IO.FileInfo) As Boolean Implements Interfaces.IAddInSystemInfoInterface.WatchFileChanged
            Return Contract.WatchFileChanged(OwnerGUID, f)
        End Function

    End Class

End Namespace
