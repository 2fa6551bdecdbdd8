Imports System.ComponentModel
Imports garleDor.Interfaces
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes
Imports System.Xml
Imports System.Xml.Linq
Imports A.MasterHolder

Partial Public NotInheritable Class gsTT_Robot
    Implements ILayout, IDisposable, ISubscribe, IWindowsSetup

    ''' <summary>
    ''' Owned by this panel. InitializeTabs puts it into LayoutRoot, and Dispose(True) disposes it
    ''' and sets it to Nothing, so LoadLayout and SaveLayout must not run after Dispose.
    ''' </summary>
    Private Rws As New RobotWorkSpace

    ''' <summary>
    ''' Detect the proper WindowSetup() values. Will be saved and sent to GS_App_Window SubClass at Startup. 
    ''' Commonly used for Properties such as: CanMinimize, CanMaximize, Title, CanMove, CanResize, SavesToLayout
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property WindowSetup() As Abstracts.WindowsSetup Implements Interfaces.IWindowsSetup.WindowSetup
        Get
            Dim wst As New garleDor.Abstracts.WindowsSetup
            With wst
                .Width = 500
                .Height = 500
                .MinHeight = 500
                .MinWidth = 500
                .CanResize = True
                .SavesToLayout = True
                .Title = "Robot"
                ' This is a fixed id for the window setup. It is separate from the ItemGUID
                ' property, which InitializeTabs gives a fresh GUID for each instance.
                .ItemGUID = "2EBA53F9-93DE-41E4-84DC-ECCE16118565"
                .AllowOnlyOnePerLayoutView = True
            End With
            Return wst
        End Get
    End Property

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' This method should be called so that you can add specific tabs that you wish to create when
        ' your control is initialized. Do not make any calls to the Notification Service here because
        ' the AddTabItem method has a call that prevents Notification during program initiation.
        InitializeTabs()

        ' Add code following InitializeComponent.
        ' If you require to run additional code 
    End Sub

    Private Sub ChangeTabitemIcon(ByVal ti As Windows.Controls.TabItem, ByVal headerName As String, ByVal picture As String)
        Dim mysp As New StackPanel
        Dim myimg As New Image
        Dim mylbl As New Label

        myimg.Source = New ImageSourceConverter().ConvertFromString(String.Format("pack://application:,,,/Resources/Graphics/{0}", picture))
        myimg.Width = 32
        myimg.Height = 32
        mylbl.Content = headerName
        mylbl.HorizontalAlignment = HorizontalAlignment.Center
        mysp.Children.Add(myimg)
        mysp.Children.Add(mylbl)
        mysp.Cursor = Input.Cursors.Hand
        ti.Header = mysp
    End Sub

    Private Sub InitializeTabs()
        ' This gives the instance the id that ReceiveNotification compares senders against and
        ' that Dispose passes to AutoStopBecauseWindowClosed.
        If ItemGUID = Nothing Then
            ItemGUID = System.Guid.NewGuid.ToString
        End If

        Dim ti As New TabItem
        ' This overrides the Bottom placement set in the XAML.
        TabControl1.TabStripPlacement = Dock.Left


        ti = New TabItem
        TabControl1.Items.Add(ti)


        ' Index 0 puts the workspace first among the Grid's children. Unless a ZIndex says
        ' otherwise, the XAML children, including ButtonOnOff, draw above it where they overlap.
        LayoutRoot.Children.Insert(0, Rws)

        'managment der Robot Config Settings
        AddHandler GetMaster.Applications.Config.Robot.OnAutoStopBecauseWindowClosed, AddressOf ReceiveNotification
        ' Both handlers are removed in Dispose. While attached, the event source holds a
        ' reference to this panel.
        AddHandler GetMaster.Applications.Config.Robot.OnRobotEnabledStateChanged, AddressOf RobotEnabledChanged
        ' The handlers are attached before these two calls, so any state event the calls raise
        ' already reaches RobotEnabledChanged and sets the button label.
        GetMaster.Applications.Config.Robot.AutoStartBecauseWindowOpened()
        GetMaster.Applications.Config.Robot.UpdateRobotTradingState()

    End Sub

    ''' <summary>
    ''' Allows you to load the proper layout state from an XMLNode
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub LoadLayout(ByVal e As System.Xml.Linq.XElement) Implements Interfaces.ILayout.LoadLayout
        Rws.LoadLayout(e)
    End Sub
    ''' <summary>
    ''' Allows you to save the proper layout state to an XMLNode
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub SaveLayout(ByVal e As System.Xml.Linq.XElement) Implements Interfaces.ILayout.SaveLayout
        Rws.SaveLayout(e)
        ' Saving the layout also saves the robot items through the application, not only the
        ' workspace state.
        GetMaster.Applications.Robot.SaveItems()
    End Sub

    Dim disposedValue As Boolean = False        ' To detect redundant calls

    Protected Sub Dispose(ByVal disposing As Boolean)
        If disposedValue = False Then
            If disposing Then
                ' The handlers are removed before AutoStopBecauseWindowClosed, so a state event
                ' raised by that stop does not update the button of a panel that is closing.
                RemoveHandler GetMaster.Applications.Config.Robot.OnAutoStopBecauseWindowClosed, AddressOf ReceiveNotification
                RemoveHandler GetMaster.Applications.Config.Robot.OnRobotEnabledStateChanged, AddressOf RobotEnabledChanged
                Rws.Dispose()
                ' This is the counterpart of AutoStartBecauseWindowOpened in InitializeTabs. It
                ' passes this panel's id so the stop is tied to this window.
                GetMaster.Applications.Config.Robot.AutoStopBecauseWindowClosed(ItemGUID)
                Rws = Nothing
            End If
        End If
        ' This is set even when disposing is False, so any later call does nothing.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Public Property ItemGUID() As String Implements ISubscribe.ItemGUID

    ''' <summary>
    ''' Used to subscribe to the Notification Service. Inside your "Select Case" 
    ''' statement of Notifications you wish to respond to, you should include which 
    ''' notifications you want to handle, but you should also include the ValuesChanged
    ''' Information Element. This Information Element is sent by various methods to 
    ''' inform the GS_App_Window that the values displayed (ie input box values) should 
    ''' be updated with information from the property values. Many winodws within GS 
    ''' will send information to your GS_App_Window (provided you subscribe to receive it) 
    ''' using properties. ValuesChanged should always call your RefreshDataDisplay method. 
    ''' Bottom line, if you want to receive properties from other GS GS_App_Windows, you need
    ''' to handle the ValuesChanged Information Element. Further information about 
    ''' ValuesChanged can be obtained by looking up "garleDor.Abstracts.NotificationInformationType"
    ''' enumeration.
    ''' </summary>
    ''' <param name="aVal"></param>
    ''' <param name="a"></param>
    ''' <remarks>Linx.Notification.Action   Arguments    
    ''' VARIES           See "garleDor.Interfaces.ISubscribe" class for property
    '''                  information (ie specific information about each 
    '''                  notification.   
    ''' </remarks>
    Private Sub ReceiveNotification(ByRef aVal As Boolean, ByVal a As String)
        'the following code insures that only another GS_App_Window can send this GS_App_Window
        'a notification. This prevents a notification loop from occurring
        If Not ItemGUID = Nothing Then
            ' aVal is ByRef and is the only result. It is set True only when this panel has an id
            ' and the sender's id differs. Otherwise it keeps the value the caller passed in.
            If Not a = ItemGUID Then
                aVal = True
            End If
        End If
    End Sub

    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles ButtonOnOff.Click
        ' The label is not set here. It changes only in RobotEnabledChanged, when a robot state
        ' event arrives.
        GetMaster.Applications.Config.Robot.ToggleRobotTrading()
    End Sub

    Private Sub RobotEnabledChanged(ByVal aVal As Boolean)
        'Event wird getriggerd, wenn Bot global aktiviert/deaktivert wird, und wenn Einzelperfoermance Bot aktiviert/deaktivert wird
        'aVal = Values changed 
        If GetMaster.Applications.Config.Robot.RobotTradingIsEnabled = True Then
            ButtonOnOffText.Text = "Robots On"
            ' Opaque bright green means on, and opaque dark green (0, 40, 0) means off.
            ButtonOnOffText.Foreground = New SolidColorBrush(Color.FromArgb(255, 0, 190, 0))
        Else
            ButtonOnOffText.Text = "Robots Off"
            ButtonOnOffText.Foreground = New SolidColorBrush(Color.FromArgb(255, 0, 40, 0))
        End If
    End Sub

End Class
