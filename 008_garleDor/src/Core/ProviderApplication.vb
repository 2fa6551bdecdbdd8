' Discovers provider add-ins, creates an instance of each and keeps them in the public Providers
' list, then answers lookups by GUID and picks small icons for providers and accounts. The
' constructor loads providers at once: first the executing assembly, then every *.isl.dll one
' folder below each add-in root. LoadProvider1 does the work for each assembly: it walks the base
' types of each public class, creates the matches through StrategyApplication.LoadAddin, sets
' their version and may write an info file next to the DLL.
Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Imports garleDor.Abstracts
Imports garleDor.Interfaces
Imports garleDor.Extensions
Imports garleDor.Provider
Imports garleDor.Scripting
Imports garleDor.Tools

Namespace Core
''' <summary> loads Providers and keeps them in Providers </summary>
<Serializable()> Public NotInheritable Class ProviderApplication : Inherits BaseApplication

#Region " events get fired when loading of Providers begins and when it is complete "

    Public Event OnLoadProvidersBegin()
    Public Event OnLoadProvidersComplete()

#End Region

    ''' <summary>
    ''' Providers must exist before LoadProviders runs, because LoadProvider1 adds to it.
    ''' </summary>
    Sub New(m As MasterApplication)
        MyBase.New(m)

        'init the container of providers        
        Providers = New List(Of ProviderBase)

        LoadProviders()

    End Sub


    ''' <summary>
    ''' Order follows loading, so providers from the executing assembly come before add-in folder
    ''' ones, and GUID lookups return the first match.
    ''' </summary>
    Public Providers As List(Of ProviderBase)

#Region " load Providers "


    ''' <summary>
    ''' Walks up the base type chain by full name. A class deriving from Broker returns True one
    ''' step up, and a plain class reaches System.Object and returns False.
    ''' </summary>
    Private Function InstanceImplements(type As Type) As Boolean
        If type Is Nothing Then Return False

        If type.FullName = "System.Object" Then Return False

        If type.FullName = "garleDor.Provider.ProviderBase" Then Return True

        If type.FullName = "garleDor.Provider.DataProvider" Then Return True

        If type.FullName = "garleDor.Provider.Broker" Then Return True

        Return InstanceImplements(type.BaseType)

    End Function

    ''' <summary>
    ''' Any existing info XML beside the DLL is deleted first. It is rewritten only if a provider in
    ''' this DLL has an update folder, so a stale file does not survive.
    ''' </summary>
    Private Sub LoadProvider1(ByVal addinDllFullPath As String)

        Dim _loadedAddin = ScriptingHelper.LoadAssemblyFromFile(addinDllFullPath)
        Dim _Addin = _loadedAddin.Data

        Dim Instance As Object = Nothing
        Dim Info As Addin.AddinClassInfo = Nothing

        Try
            If File.Exists(addinDllFullPath & ".xml") Then File.Delete(addinDllFullPath & ".xml")
        Catch
        End Try

        Dim InstanceFullName As String

        ' Exceptions for one type, such as a failed cast to IAddinClassInfo, are caught so that
        ' the remaining types are still tried.
        For Each t In _Addin.GetTypes
            If t.IsClass AndAlso t.IsPublic Then
                Try

                    If InstanceImplements(t) = False Then Continue For

                    If t.FullName.EndsWith("BrokersInternalBase") = True Then Continue For
                    If t.FullName.EndsWith("DataProviderBaseExtension") = True Then Continue For

                    Instance = StrategyApplication.LoadAddin(_Addin, t.FullName) 'find their class and start them.
                    InstanceFullName = t.FullName
                    Info = CType(Instance, IAddinClassInfo).AddinInfo

                    If Info Is Nothing Then Continue For
                    If Instance Is Nothing Then Continue For

                    ' setting Version from Assembly

                    Info.Version = t.Assembly.FullName.Split(","c)(1).Split("="c)(1)
                    Providers.Add(CType(Instance, ProviderBase))

                    Try
                        ' A String compared with Nothing is also True for an empty string, so a
                        ' blank folder counts as none. Only the first provider with a folder
                        ' writes the file, because later ones find it already there.
                        If Info.UpdateURLFolder <> Nothing Then

                            If Not (File.Exists(addinDllFullPath & ".xml")) Then File.WriteAllText(addinDllFullPath & ".xml", Info.Save.ToString)

                        End If
                    Catch
                    End Try


                    ToolSet.Dispose(Instance)
                Catch
                    ToolSet.Dispose(Instance)
                End Try
            End If
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Built-in providers load before the add-in folders, and the begin and complete events wrap
    ''' only the folder scan.
    ''' </summary>
    Private Sub LoadProviders()

        LoadProviders_auto()
        LoadProviders_MyAddinFolder()

    End Sub

    ''' <summary>
    ''' Providers included in assembly create provider info file
    ''' </summary>
    Private Sub LoadProviders_auto()

        LoadProvider1(Reflection.Assembly.GetExecutingAssembly.Location)

    End Sub

    ''' <summary>
    ''' Providers in the subfolders of the addin root folders
    ''' </summary>
    Private Sub LoadProviders_MyAddinFolder()

        RaiseEvent OnLoadProvidersBegin()

        Master.ReportStatus("Loading Providers")

        Dim _roots = Master.Applications.Strategy.GetAddinRootFolders


        For Each _folder In _roots
            Try
                ' This makes sure each root has at least the MyAddinFolder subdirectory. A failure
                ' to create it is ignored.
                If Directory.Exists(_folder & "\MyAddinFolder") = False Then Directory.CreateDirectory(_folder & "\MyAddinFolder")
            Catch ex As Exception

            End Try

        Next

        For Each root In _roots

            ' Only DLLs in direct subdirectories of a root are scanned, not the root itself or
            ' deeper levels.
            For Each subdir As String In Directory.GetDirectories(root)

                For Each file As String In Directory.GetFiles(subdir, "*.isl.dll") ' they need this pattern.
                    ' A file that fails to load or to give its types is skipped, so the rest still load.
                    Try
                        LoadProvider1(file)
                    Catch
                    End Try
                Next

            Next
        Next


        RaiseEvent OnLoadProvidersComplete()

        Master.ReportStatus("")

    End Sub

#Region " it starts it "

    ''' <summary>
    ''' Start and ShutDown do nothing, because all loading happens in the constructor.
    ''' </summary>
    Public Overrides Sub Start()

    End Sub

    Public Overrides Sub ShutDown()

    End Sub

#End Region

#Region " Providers Helpers "

    ''' <summary>
    ''' Returns Nothing if no provider has that GUID.
    ''' </summary>
    Function GetByGUID(e As String) As ProviderBase

        Return Providers.FirstOrDefault(Function(b) b IsNot Nothing AndAlso (b.AddinInfo.UniqueGUID = e))

    End Function

    Function GetBrokerByGUID(e As String) As Broker

        ' A non-Broker with the same GUID is skipped, so a later Broker can still match.
        Return CType(Providers.FirstOrDefault(Function(b) ((b IsNot Nothing) AndAlso (b.AddinInfo.UniqueGUID = e) AndAlso (TypeOf b Is Broker))), Broker)

    End Function

#End Region

#Region " Icon "

    Public Function GetIcon16(BrokerID As String) As Object

        ' An empty or Nothing ID also becomes "0", and the ?. returns Nothing when no provider has
        ' that GUID.
        If BrokerID = Nothing Then BrokerID = "0"

        Return GetByGUID(BrokerID)?.Icon16


    End Function

    Private Shared ReadOnly Property IconAccountGroupTemplate16 As System.Windows.Media.ImageSource
        Get
            ' Each read builds a new ImageSource from the pack resource and returns Nothing if
            ' conversion fails.
            Dim ImageString = String.Format("pack://application:,,,/Resources/Graphics/Account_Group_Template_16.png")

            Try

                Dim i = CType(New ImageSourceConverter() _
                                 .ConvertFromString((ImageString)), ImageSource)


                Return i

            Catch
            End Try

            Return Nothing

        End Get
    End Property


    ''' <summary>
    ''' Encodes the WPF frame as BMP into memory and builds a GDI+ Bitmap from that stream.
    ''' </summary>
    Private Function BitmapSourceToBitmap(source As BitmapSource) As Bitmap

        Dim bitmap As Bitmap

        Using ms As New MemoryStream
            Dim encoder As BitmapEncoder = New BmpBitmapEncoder
            encoder.Frames.Add(BitmapFrame.Create(source))
            encoder.Save(ms)
            bitmap = New Bitmap(ms)
        End Using

        Return bitmap
    End Function

    Public Function GetIcon16(a As Abstracts.Account) As Object

        ' Accounts in an AccountGroup context get the fixed group icon. All others get their
        ' broker's icon through the GUID lookup.
        Select Case CType(a, AccountSuperBase).TradingContextType
            Case Abstracts.AccountSuperBase.EnumTradingContextType.AccountGroup

                Return IconAccountGroupTemplate16
            Case Else
        End Select

        Return GetIcon16(CType(a, AccountBase).BrokerID)

    End Function

#End Region

End Class
End Namespace
