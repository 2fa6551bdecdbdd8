' Builds a clickable menu entry as a user control: a horizontal panel holds a left image, a text
' label and a right image, each collapsed until given content. The children ignore hit testing, so
' clicks land on the control itself. CloseOnClick is only stored here.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls

Public NotInheritable Class MenuItemEx
	Inherits UserControl
	Implements IDisposable

#Region "Constructor"

	''' <summary>
	''' Field initializers run before this body, so the image, label and panel already exist when
	''' they are configured here.
	''' </summary>
	Public Sub New()

		Image.Visibility = Visibility.Collapsed
		Label_.Visibility = Visibility.Collapsed
		RightSidedImage_.Visibility = Visibility.Collapsed

		With Image
			.Margin = New Thickness(2)
			.IsHitTestVisible = False
			.VerticalAlignment = VerticalAlignment.Center
		End With

		With Label_
			.Margin = New Thickness(2)
			.IsHitTestVisible = False
			.VerticalAlignment = VerticalAlignment.Center
		End With

		With RightSidedImage_
			.Margin = New Thickness(2)
			.IsHitTestVisible = False
			.VerticalAlignment = VerticalAlignment.Center
		End With

		Panel_.IsHitTestVisible = False
		Panel_.Orientation = Orientation.Horizontal
		Panel_.Children.Add(Image)
		Panel_.Children.Add(Label_)
		Panel_.Children.Add(RightSidedImage_)

		' A non-null brush lets the empty areas receive mouse input, and an alpha of 1 keeps it
		' practically invisible.
		MyBase.Background = New SolidColorBrush(Color.FromArgb(1, 255, 255, 255))
		MyBase.Cursor = Input.Cursors.Hand
		MyBase.IsEnabled = True
		MyBase.Content = Panel_

	End Sub

#End Region

#Region "Public Properties"


	Private Image_ As Global.System.Windows.Controls.Image = New Global.System.Windows.Controls.Image
	Public ReadOnly Property Image As Global.System.Windows.Controls.Image
		Get
			Return Image_
		End Get
	End Property


	Public Property ImageSource As Global.System.Windows.Media.ImageSource
		Get

			Return Image.Source
		End Get
		Set(ByVal value As Global.System.Windows.Media.ImageSource)
			' Visibility follows the source, so an entry with no image takes no space.
			If value Is Nothing Then
				Image.Visibility = Visibility.Collapsed
			Else
				Image.Visibility = Visibility.Visible
			End If
			Image.Source = value
		End Set
	End Property


	Private RightSidedImage_ As Global.System.Windows.Controls.Image = New Global.System.Windows.Controls.Image

	Public Property RightSidedImageSource As Global.System.Windows.Media.ImageSource
		Get
			Return RightSidedImage_.Source
		End Get
		Set(ByVal value As Global.System.Windows.Media.ImageSource)
			' Same rule as ImageSource: a null source collapses the right-hand image.
			If value Is Nothing Then
				RightSidedImage_.Visibility = Visibility.Collapsed
			Else
				RightSidedImage_.Visibility = Visibility.Visible
			End If
			RightSidedImage_.Source = value
		End Set
	End Property


	Private Label_ As Label = New Label

	Public Property Title() As String
		Get
			Return Label_.Content
		End Get
		Set(ByVal value As String)
			Label_.Content = value
			' Nothing or an empty string collapses the label, so an entry can show an image only.
			Label_.Visibility = If(value = Nothing, Visibility.Collapsed, Visibility.Visible)
		End Set
	End Property


	Private Panel_ As StackPanel = New StackPanel

	Public Property CloseOnClick As Boolean
#End Region

#Region "Disposables"

	Private Resources As Boolean
	''' <summary>
	''' Releases the image sources and drops the child references. The children stay in the panel.
	''' After this, Image returns Nothing, and setting ImageSource, RightSidedImageSource or Title
	''' throws because their backing fields are gone.
	''' </summary>
	Protected Overloads Sub Dispose(ByVal disposing As Boolean)
		If Resources = False Then
			If disposing Then


				Image.Source = Nothing
				RightSidedImage_.Source = Nothing

				Image_ = Nothing
				RightSidedImage_ = Nothing
				Panel_ = Nothing
				Label_ = Nothing
			End If
		End If
		Resources = True
	End Sub
	Public Overloads Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

End Class
