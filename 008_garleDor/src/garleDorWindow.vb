Imports System.Windows.Media
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Controls
Imports gsCommon

''' <summary>
''' Represents a garleDor window.
''' </summary>
Public NotInheritable Class garleDorWindow
    Inherits Window
    Implements IDisposable

#Region "Constructors"

    ''' <summary>
    ''' Builds the fixed visual tree once; callers only ever replace what sits inside ContentGrid.
    ''' </summary>
    Public Sub New()

        ' Create RootGrid
        Me.RootGrid = New Grid

        ' Create ContentGrid
        Me.ContentGrid = New ContentControl()

        ' Create WindowStylePresenter1
        Me.WindowStylePresenter1 = New WindowStylePresenter()

        ' Normal is the starting type, so the ToolBox rule in ContentGrid_SizeChanged only applies
        ' once a caller changes it.
        DialogType = gsWindow.DialogTypes.Normal

        'fix for non-panel control content
        With Me.ContentGrid
            ' Stretching both the control and its content lets content that is not a panel fill
            ' the window instead of shrinking to its natural size.
            .HorizontalAlignment = HorizontalAlignment.Stretch
            .VerticalAlignment = VerticalAlignment.Stretch
            .VerticalContentAlignment = VerticalAlignment.Stretch
            .HorizontalContentAlignment = HorizontalAlignment.Stretch
        End With

        ' Build control tree
        RootGrid.Children.Add(Me.WindowStylePresenter1)
        ' ContentGrid is added after the presenter, so in the shared grid cell it is drawn on top
        ' of it.
        RootGrid.Children.Add(Me.ContentGrid)

        ' The Content property below shadows the base one, so setting Content from outside never
        ' replaces RootGrid.
        MyBase.Content = RootGrid
    End Sub
     
#End Region ' Constructors

#Region "Private Members"

    Private WithEvents RootGrid As Grid
    Private WithEvents ContentGrid As ContentControl
    Private WithEvents WindowStylePresenter1 As WindowStylePresenter

#End Region ' Private Members

#Region "Public Events"

    ''' <summary>
    ''' GotFocus bubbles, so this fires when RootGrid or any element inside it receives focus.
    ''' </summary>
    Public Event RootGridGotFocus()

#End Region ' Public Events

#Region "Public Properties"

    Friend Property DialogType As gsWindow.DialogTypes


    ''' <summary>
    ''' Gets/sets the content of the window.
    ''' </summary>
    Public Shadows Property Content() As Object
        Get
            Return ContentGrid.Content
        End Get
        Set(ByVal value As Object)
            ContentGrid.Content = value
        End Set
    End Property

#End Region ' Public Properties

#Region "Methods"

#Region "Protected"
    ''' <summary>
    ''' After this runs, Content and the size handler must not be used, because ContentGrid is
    ''' Nothing. Setting a WithEvents field to Nothing also detaches its Handles routines.
    ''' </summary>
    Protected Overloads Sub Dispose(ByVal disposing As Boolean)

        ' Check to see if Dispose has already been called
        If Not Me.disposed Then
            ' If disposing equals true, dispose all managed
            ' and unmanaged resources.
            If disposing Then
                ' Dispose managed resources.
                MyBase.Content = Nothing
                RootGrid.Children.Clear()
                WindowStylePresenter1.Dispose()
                ContentGrid.Content = Nothing
                ContentGrid = Nothing
                RootGrid = Nothing
                WindowStylePresenter1 = Nothing

            End If

            ' Note that this is not thread safe.
        End If
        Me.disposed = True
    End Sub

    ''' <summary>
    '''  Check to see if Dispose has already been called.
    ''' </summary>
    Private disposed As Boolean = False

#End Region ' Protected

#Region "Private"



    ''' <summary>
    ''' Handles the SizeChanged for the ContentGrid.
    ''' </summary>
    Private Sub ContentGrid_SizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs) Handles ContentGrid.SizeChanged

        ' When Width or Height is unset (NaN), every comparison is false and no clamping happens.
        If WindowState = WindowState.Minimized Then
            ' do nothing
        Else
            ' If a minimum size is specified, do not let the user set it smaller.
            If MinWidth > 0 Then
                If Width < MinWidth Then
                    width = MinWidth
                End If
            End If

            If MinHeight > 0 Then
                If Height < MinHeight Then
                    Height = MinHeight
                End If
            End If

            ' if a maximum size is specified don't let the user set it bigger.
            If MaxWidth > 0 Then
                If Width > MaxWidth Then
                    Width = MaxWidth
                End If
            End If
            If MaxHeight > 0 Then
                If Height > MaxHeight Then
                    Height = MaxHeight
                End If
            End If
        End If

        ' This sits outside the minimized check, so a minimized ToolBox is restored to Normal on
        ' the next content size change.
        If DialogType = gsWindow.DialogTypes.ToolBox Then
            If WindowState <> WindowState.Normal Then
                WindowState = WindowState.Normal
            End If
        Else
            ' do nothing

        End If
    End Sub


    Private Sub RootGrid_GotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles RootGrid.GotFocus
        RaiseEvent RootGridGotFocus()
    End Sub


#End Region ' Private

#End Region ' Methods

#Region "Implements IDisposable"

    ''' <summary>
    ''' Disposes this window.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub

#End Region ' Implements IDisposable

End Class
