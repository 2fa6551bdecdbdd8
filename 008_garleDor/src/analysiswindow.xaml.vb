' Hosts one analysis add-in at a time in ToolWorkspace, loading it through the master
' application's Strategy service. An add-in is loaded in three cases: when exactly one analysis
' window is registered (on Loaded or on the analysis-home command), when a tool TextBlock is
' clicked, or when the master routes an Analysis command with an add-in key. Before a switch,
' DestroyAddinAnalysisObject disposes the hosted add-in and empties the workspace. Events from the
' master arrive through WithEvents fields set in the constructor.
Imports garleDor.Addin
Imports garleDor.Core

Partial Public NotInheritable Class AnalysisWindow : Inherits UserControl : Implements IDisposable

    Private WithEvents _master As MasterApplication
    Private WithEvents _UI As UIApplication
    Private ReadOnly Property Master As MasterApplication
        Get
            Return _master
        End Get
    End Property

    Public Sub New(ByVal m As MasterApplication)
        InitializeComponent()
        ' Assigning the WithEvents fields here attaches the OnDoCommand and OnDoRoutedCommand
        ' handlers.
        _master = m : _UI = m.Applications.UI
    End Sub

    Private Sub AnalysisWindow_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ResetGridHOME()
    End Sub

#Region "DETAILED VIEW LOADING"
    Private Sub OnLoadTool(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim x As TextBlock = CType(sender, TextBlock)
        ' Clicking the tool already shown does nothing; the match is made on the add-in's
        ' UniqueGUID held in the TextBlock's Tag.
        If Not AddInAnalysisWindow Is Nothing Then
            If CType(x.Tag, AddInClassInfo).UniqueGUID = AddInAnalysisWindow.AddinInfo.UniqueGUID Then
                x = Nothing
                Exit Sub
            End If
        End If

        DestroyAddinAnalysisObject()
        LoadDetailedView(CType(x.Tag, AddInClassInfo))
        x = Nothing
    End Sub

    ''' <summary>
    ''' Treats the first child of ToolWorkspace as an AddInAnalysisWindow, and DirectCast throws for
    ''' any other type. The add-in is disposed before removal, and the field is cleared so later
    ''' GUID checks see nothing loaded.
    ''' </summary>
    Private Sub DestroyAddinAnalysisObject()
        If ToolWorkspace.Children.Count > 0 Then
            DirectCast(ToolWorkspace.Children(0), AddInAnalysisWindow).Dispose()
        End If
        ToolWorkspace.Children.Clear()
        AddInAnalysisWindow = Nothing
    End Sub
#End Region

#Region "IDisposal"
    'DO NOT CHANGE THESE.. terminal logic added here
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overloads Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                DestroyAddinAnalysisObject()
                If Not AddInAnalysisWindow Is Nothing Then AddInAnalysisWindow.Dispose() : AddInAnalysisWindow = Nothing
                _master = Nothing : _UI = Nothing
            End If

        End If
        Me.disposedValue = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "MasterApplication Interaction"

#Region "Detail View"
    ''' <summary>
    ''' Delegates to the same method on the same instance compare equal, so RemoveHandler with a new
    ''' delegate detaches the one added earlier. Adding twice without removing attaches the handler
    ''' twice.
    ''' </summary>
    Private Sub SetToolEnable(ByVal c As TextBlock, ByVal b As Boolean)
        If b Then AddHandler c.MouseLeftButtonDown, New System.Windows.Input.MouseButtonEventHandler(AddressOf OnLoadTool) _
        Else RemoveHandler c.MouseLeftButtonDown, New System.Windows.Input.MouseButtonEventHandler(AddressOf OnLoadTool)
    End Sub

#Region "Analysis Addin "
    Private WithEvents AddInAnalysisWindow As AddInAnalysisWindow
    Private Sub LoadDetailedView(ByVal addinDetail As AddInClassInfo)
        ' The Strategy service creates the add-in and connects it before it joins the visual tree.
        AddInAnalysisWindow = CType(Master.Applications.Strategy.LoadAddin(addinDetail), AddInAnalysisWindow)
        Master.Applications.Strategy.AttachAddinConnection(AddInAnalysisWindow)
        ToolWorkspace.Children.Clear()
        ToolWorkspace.Children.Add(AddInAnalysisWindow)
        ' Add-ins that manage solutions receive every scanner provider of type
        ' _2_Actuator_AnalysisWindowProvider_ToolAtOnce, as a list built now rather than a live
        ' query.
        If TypeOf AddInAnalysisWindow Is Interfaces.IAddInAnalysisWindowManagerOfAnalysisWindowSolution Then
            DirectCast(AddInAnalysisWindow, Interfaces.IAddInAnalysisWindowManagerOfAnalysisWindowSolution).AnalysisWindowSolutions = (From o In Master.Applications.Strategy.StrategyScannerProvider Where o.AddinType = AddinClassInfo.EnumAddinType._2_Actuator_AnalysisWindowProvider_ToolAtOnce).ToList
        End If
        ' StartUpUI runs last, once the add-in is hosted and any solution list has been set.
        AddInAnalysisWindow.StartUpUI()
    End Sub
#End Region
#End Region

    Private Sub OnDoCommand(ByVal ec As ToolbarCommand.Commands) Handles _master.OnDoCommand
        Select Case ec
            Case ToolbarCommand.Commands.ReportingAnalysisHome
                DestroyAddinAnalysisObject()
                ResetGridHOME()
        End Select
    End Sub

    Private Sub ResetGridHOME()
        LoadHomeToolWorkspace()
    End Sub

    Private Sub LoadHomeToolWorkspace()
        ' Automatic loading happens only when exactly one analysis window add-in is registered;
        ' with none or several, the workspace is left as it is.
        If Master.Applications.Strategy.StrategyAnalysisWindow.Count = 1 _
        Then LoadDetailedView(Master.Applications.Strategy.StrategyAnalysisWindow.First)
    End Sub

    Private Sub OnDoRoutedCommand _
        (
        ByVal executeTarget As MasterApplication.CommandRoute,
         ByVal parameter As String
        ) Handles _master.OnDoRoutedCommand
        ' Only the Analysis route is handled, with parameter used as the key for GetAddinClassInfo
        ' among _8_AnalysisStrategyOptimizations add-ins; other routes are ignored.
        Select Case executeTarget
            Case MasterApplication.CommandRoute.Analysis
                DestroyAddinAnalysisObject()
                LoadDetailedView(Master.Applications.Strategy.GetAddinClassInfo(AddinClassInfo.EnumAddinType._8_AnalysisStrategyOptimizations, parameter))
            Case Else
        End Select
    End Sub


#End Region

End Class
