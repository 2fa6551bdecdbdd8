' Defines two bindable settings groups. One sets how often the application polls for quotes,
' positions, accounts and orders; the other covers how layouts are saved, account-list syncing and
' the debug switch. Each class inherits ConfigSetting and implements IEditableObject: BeginEdit
' and CancelEdit do nothing, and EndEdit raises OnEndEdit to tell listeners an edit is done.
' Display and Range carry each property's label, description and allowed bounds, while the
' property code stores values as given.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Namespace Settings

    <Serializable(), Bindable(True)> Public NotInheritable Class PerformanceSettings
        Inherits ConfigSetting
        Implements IEditableObject

#Region "       MEMBERS"
        ''' <summary>
        ''' Backing fields hold the defaults in seconds: quotes, positions and orders every 1
        ''' second, accounts every 15.
        ''' </summary>
        Private _QuoteQuerySpeed As Double = 1
        Private _PostionQuerySpeed As Double = 1
        Private _AccountQuerySpeed As Double = 15
        Private _OrderQuerySpeed As Double = 1

        ''' <summary>
        ''' The getter and setter pass the value straight through with no clamping. A value below
        ''' 0.25 is stored unless a validator reads the Range attribute first.
        ''' </summary>
        <Display(Name:="Quote Query Speed", Description:="Speed in seconds the application attempts to query for new quote information.")>
        <Range(0.25, 1000)>
        Public Property QuoteQuerySpeed As Double
            Get
                Return _QuoteQuerySpeed
            End Get
            Set(value As Double)
                _QuoteQuerySpeed = value
            End Set
        End Property

        <Display(Name:="Postion Query Speed", Description:="Speed in seconds the application attempts to query for new position information.")>
        <Range(0.25, 1000)>
        Public Property PostionQuerySpeed As Double
            Get
                Return _PostionQuerySpeed
            End Get
            Set(value As Double)
                _PostionQuerySpeed = value
            End Set
        End Property

        ''' <summary>
        ''' Account and order polling have a 0.5 second floor, twice the 0.25 allowed for quotes and
        ''' positions.
        ''' </summary>
        <Display(Name:="Account Query Speed", Description:="Speed in seconds the application attempts to query for new account information.")>
        <Range(0.5, 1000)>
        Public Property AccountQuerySpeed As Double
            Get
                Return _AccountQuerySpeed
            End Get
            Set(value As Double)
                _AccountQuerySpeed = value
            End Set
        End Property


        <Display(Name:="Order Query Speed", Description:="Speed in seconds the application attempts to query for new order information.")>
        <Range(0.5, 1000)>
        Public Property OrderQuerySpeed As Double
            Get
                Return _OrderQuerySpeed
            End Get
            Set(value As Double)
                _OrderQuerySpeed = value
            End Set
        End Property


#End Region

#Region "        Interface"
        Public Event OnEndEdit()

        Public Sub BeginEdit() Implements IEditableObject.BeginEdit

        End Sub
        Public Sub CancelEdit() Implements IEditableObject.CancelEdit

        End Sub
        ''' <summary>
        ''' BeginEdit and CancelEdit hold no snapshot, so a cancel does not restore earlier speeds.
        ''' </summary>
        Public Sub EndEdit() Implements IEditableObject.EndEdit
            RaiseEvent OnEndEdit()
        End Sub
#End Region

    End Class

    <Serializable(), System.ComponentModel.Bindable(True)>
    Public NotInheritable Class LayoutSetting
        Inherits ConfigSetting
        Implements IEditableObject

#Region "       MEMBERS"
        ''' <summary>
        ''' Saving on exit and timed auto-save are separate flags, and both are on by default.
        ''' </summary>
        <Display(Name:="Save Layout On Exit", Description:="Save layout when exiting.")>
        Public Property AutoSaveLayoutOnExit As Boolean = True
        <Display(Name:="Auto Save Layout", Description:="Automatically saves layout in minute intervals.")>
        Public Property AutoSaveLayout As Boolean = True
        ''' <summary>
        ''' Interval in minutes, bounded 1 to 90, default 5.
        ''' </summary>
        <Display(Name:="Auto Save Layout Interval (minutes)", Description:="Specifies the intervals in minutes the layout auto saves.")>
        <Range(1, 90)>
        Public Property AutoSaveLayoutIntervals As Integer = 5

        ''' <summary>
        ''' On by default. The flag is only stored here, and acting on it happens elsewhere.
        ''' </summary>
        <Display(Name:="Synchronize Account List", Description:="Forces all windows that use or pivot from account selection to be synchronized when one changes.")>
        Public Property SyncAccountsDropDownAction As Boolean = True

        <Display(Name:="Debug Mode", Description:="Only enable debug mode when your system requires diagnostics. Debug mode will writes reports on garleDor activity. This process will slow overall performance so only use when required. Search your computer for 'garleDor_DEBUG_*' to locate debug files.")>
        Public Property DebugMode As Boolean = False

#End Region


#Region "        Interface"
        Public Event OnEndEdit()

        Public Sub BeginEdit() Implements IEditableObject.BeginEdit

        End Sub
        Public Sub CancelEdit() Implements IEditableObject.CancelEdit

        End Sub
        ''' <summary>
        ''' Raises OnEndEdit. Because BeginEdit and CancelEdit are empty, values set before a cancel
        ''' stay in place.
        ''' </summary>
        Public Sub EndEdit() Implements IEditableObject.EndEdit
            RaiseEvent OnEndEdit()
        End Sub
#End Region


    End Class

End Namespace
