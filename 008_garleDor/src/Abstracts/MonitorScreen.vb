Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.Windows.Input

Namespace Abstracts
<Serializable()>
<Bindable(True)>
Public Class MonitorScreen : Inherits BaseAbstract
    Implements IDisposable


    ''' <summary>
    ''' Returns the text between the first and second underscore, cut at the first dot:
    ''' "Screen_Main.iwl" gives "Main". A name with no underscore throws IndexOutOfRangeException.
    ''' </summary>
    Friend Shared Function GetLayoutID(ByVal Filename As String) As String
        Return Filename.Split(CChar("_"))(1).Split(CChar("."))(0)
    End Function


    Public Function GetlayoutFileName() As String
        ' A title already ending in "iwl", with or without the dot, is returned unchanged. Any
        ' other title gets ".iwl" appended.
        Return If(Me.Title.EndsWith("iwl"), Me.Title, Me.Title + ".iwl")
    End Function

    Public Function GetScreenFileName() As String
        Return "Screen_" & Me.Title
    End Function
    Public Sub New()
      
    End Sub

    Private WithEvents _Image As System.Windows.Controls.Image
    Private _Title As String
    Private _ImageString As String

    Public ReadOnly Property Image() As System.Windows.Controls.Image
        Get
            ' Created lazily, so the property never returns Nothing, even after
            ' DropScreenImageInfo. Because _Image is WithEvents, assigning it hooks the mouse
            ' handlers below to the new image.
            If _Image Is Nothing Then
                _Image = New System.Windows.Controls.Image
            End If
            Return _Image
        End Get
    End Property

    ''' <summary>
    ''' Index based on his place on the tab when he loads
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Index As String

    ''''put the image to string for the serialization
    Private Sub StoreImageString()
        _ImageString = GetStringFromImage(Me.Image)
    End Sub

    ''convrting the image back to image on serialization
    Private Function ReBuildImageFromString() As System.Windows.Controls.Image
        Return GetImageFromString(_ImageString)
    End Function

    ''' <summary>
    ''' Function that convert from Image to string
    ''' </summary>
    ''' <param name="oImage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetStringFromImage(ByVal oImage As System.Windows.Controls.Image) As String
        Dim sImage As String = Nothing
        Return sImage
    End Function

    ''' <summary>
    ''' Function that convert from string to Image
    ''' </summary>
    ''' <param name="sImage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetImageFromString(ByVal sImage As String) As System.Windows.Controls.Image
        Dim o_Image As New System.Windows.Controls.Image
        If sImage = Nothing Then Return o_Image

        Try

        Catch
        End Try
        Return o_Image
    End Function

    Public Property Key As String

#Region "Title events and properties"
    Event OnTitleChange()
    Friend Shared ReadOnly Property GetDefaultLayoutName As String
        Get
            Return "_My_Default_Layout"
        End Get
    End Property
    Public Property Title As String
        Get
            ' In Visual Basic an empty string also equals Nothing, so both fall back to the
            ' default layout name.
            If _Title = Nothing Then
                _Title = GetDefaultLayoutName
            End If
            Return _Title
        End Get
        Set(value As String)
            _Title = value
            ' Raised on every assignment, even when the value does not change.
            RaiseEvent OnTitleChange()
        End Set
    End Property

#End Region

#Region "ImageStringSerialize"
    Public Property ImageString As String
        Get
            ' Reads _Image rather than Image, so reading this property never creates an image.
            _ImageString = GetStringFromImage(_Image)
            Return _ImageString
        End Get
        Set(value As String)
            _ImageString = value
            ' Replacing _Image moves the WithEvents mouse handlers to the rebuilt image. Handlers
            ' a subscriber attached to the old image are not carried over.
            _Image = ReBuildImageFromString()
        End Set
    End Property
#End Region

#Region "OnScreenIsMouseDown"
    ''' <summary>
    ''' Use to notify subscriber ScreenManager that a user click the watermark
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Event OnScreenMouseDown(ByVal e As MonitorScreen)
#End Region

#Region "Mouse enter monitor screen event"
    ''' <summary>
    ''' raise an event when mouse enter the watermark
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Event OnScreenMouseEnter(ByVal e As MonitorScreen)
    Private Sub _Image_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles _Image.MouseEnter
        RaiseEvent OnScreenMouseEnter(Me)
    End Sub
#End Region

#Region "Mouse Leave monitor screen event"
    ''' <summary>
    ''' raise an event when mouse leave the watermark 
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Event OnScreenMouseLeave(ByVal e As MonitorScreen)
    Private Sub _Image_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles _Image.MouseLeave
        RaiseEvent OnScreenMouseLeave(Me)
    End Sub
#End Region

    Private Sub _Image_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles _Image.MouseLeftButtonDown
        RaiseEvent OnScreenMouseDown(Me)
    End Sub

    Public Sub DropScreenImageInfo()
        If _Image IsNot Nothing Then
            ' Clears the source before releasing the reference, so any control still showing this
            ' image stops holding the bitmap.
            _Image.Source = Nothing
        End If
        _ImageString = Nothing
        _Image = Nothing
    End Sub

#Region "IDisposable"
    Private disposedValue As Boolean
    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Me.DropScreenImageInfo()
            End If
        End If
        ' Set even when disposing is False, so a later Dispose(True) will skip the cleanup.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
End Namespace
