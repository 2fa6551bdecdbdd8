Namespace Tools

    ''' <summary>
    ''' Small shared helpers of the program: disposing views, reading XML resources and attributes,
    ''' file dialog filters, images, colours and the vendor host the program talks to.
    ''' </summary>
    Public NotInheritable Class ToolSet

        ''' <summary>The picture formats SaveToImage writes; the names are file extensions.</summary>
        Public Enum EnumImageType
            jpg = 0
            png
            bmp
            gif
            tiff
        End Enum

        ''' <summary>The environment variable that names the vendor host; this machine when not set.</summary>
        Public Const HostSetting As String = "GARLEDOR_HOST"

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Releases a view or object: a panel's children first (then the panel is emptied), a
        ''' content control's content, and the object itself when it is disposable.
        ''' </summary>
        Public Shared Sub Dispose(o As Object)
            If o Is Nothing Then Return
            If TypeOf o Is Panel Then
                Dim p = CType(o, Panel)
                For Each c In p.Children.OfType(Of Object).ToList
                    Dispose(c)
                Next
                p.Children.Clear()
            ElseIf TypeOf o Is ContentControl Then
                Dim c = CType(o, ContentControl)
                Dim content = c.Content
                c.Content = Nothing
                Dispose(content)
            End If
            If TypeOf o Is IDisposable Then CType(o, IDisposable).Dispose()
        End Sub

        ''' <summary>Empties a grid: its children are released, its rows and columns removed.</summary>
        Public Shared Sub CleanGrid(g As Grid)
            If g Is Nothing Then Return
            Dispose(g)
            g.RowDefinitions.Clear()
            g.ColumnDefinitions.Clear()
        End Sub

        ''' <summary>
        ''' The value of an attribute. With a default, the text is converted to the default's type
        ''' (an enum by name or number, a Boolean, a number); a missing or unreadable attribute gives the default.
        ''' </summary>
        Public Shared Function LoadAttribute(e As XElement, Name As String, Optional DefaultValue As Object = Nothing) As Object
            If e Is Nothing OrElse e.Attribute(Name) Is Nothing Then Return DefaultValue
            Dim v As String = e.Attribute(Name).Value
            If DefaultValue Is Nothing OrElse TypeOf DefaultValue Is String Then Return v
            Try
                Dim t = DefaultValue.GetType
                If t.IsEnum Then Return [Enum].Parse(t, v, True)
                Return Convert.ChangeType(v, t, Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                Return DefaultValue
            End Try
        End Function

        ''' <summary>An XML document embedded in an assembly; the resource is found by its full name or its end.</summary>
        Public Shared Function LoadXML(ResourceName As String, a As Reflection.Assembly) As XDocument
            Dim name = a.GetManifestResourceNames.FirstOrDefault(Function(n) String.Equals(n, ResourceName, StringComparison.OrdinalIgnoreCase))
            If name Is Nothing Then name = a.GetManifestResourceNames.FirstOrDefault(Function(n) n.EndsWith(ResourceName, StringComparison.OrdinalIgnoreCase))
            If name Is Nothing Then Throw New IO.FileNotFoundException("No embedded resource " & ResourceName & " in " & a.GetName.Name)
            Using s = a.GetManifestResourceStream(name)
                Return XDocument.Load(s)
            End Using
        End Function

        ''' <summary>An XML document among the program's resources ("/;component/Resources/...").</summary>
        Public Shared Function LoadXML(ResourcePath As String) As XDocument
            Using s = GetResourceStream(ResourcePath)
                Return XDocument.Load(s)
            End Using
        End Function

        ''' <summary>A text (a mail template ...) among the program's resources.</summary>
        Public Shared Function LoadLocalStringResource(ResourcePath As String) As String
            Using s = GetResourceStream(ResourcePath), r As New IO.StreamReader(s)
                Return r.ReadToEnd
            End Using
        End Function

        Private Shared Function GetResourceStream(ResourcePath As String) As IO.Stream
            Dim info = Application.GetResourceStream(New Uri(ResourcePath.TrimStart("/"c).Insert(0, "/"), UriKind.Relative))
            If info Is Nothing Then Throw New IO.FileNotFoundException("No resource " & ResourcePath)
            Return info.Stream
        End Function

        ''' <summary>True when Value is a name (any case) or a number of the enum.</summary>
        Public Shared Function EnumIsDefined(t As Type, Value As Object) As Boolean
            If Value Is Nothing Then Return False
            If TypeOf Value Is String Then
                Return [Enum].GetNames(t).Any(Function(n) String.Equals(n, CStr(Value), StringComparison.OrdinalIgnoreCase))
            End If
            Return [Enum].IsDefined(t, Convert.ChangeType(Value, [Enum].GetUnderlyingType(t)))
        End Function

        ''' <summary>The vendor host the program talks to: the GARLEDOR_HOST setting, else this machine.</summary>
        Public Shared Function GetCurrentUri() As Uri
            Dim host = Environment.GetEnvironmentVariable(HostSetting)
            If String.IsNullOrWhiteSpace(host) Then host = "http://localhost/"
            Return New Uri(host)
        End Function

        ''' <summary>An image of the program's graphics (Resources/Graphics); a blank image when it is missing.</summary>
        Public Shared Function GetImage(Name As String) As ImageSource
            Try
                Dim b As New BitmapImage
                b.BeginInit()
                b.UriSource = New Uri("pack://application:,,,/Resources/Graphics/" & Name)
                b.CacheOption = BitmapCacheOption.OnLoad
                b.EndInit()
                Return b
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UriFormatException OrElse TypeOf ex Is NotSupportedException
                Return BitmapSource.Create(1, 1, 96, 96, PixelFormats.Bgra32, Nothing, New Byte() {0, 0, 0, 0}, 4)
            End Try
        End Function

        ''' <summary>The colour faded towards white by Percent (0: unchanged, 100: white).</summary>
        Public Shared Function GetFadedColor(c As Color, Percent As Double) As Color
            Dim f = Math.Max(0, Math.Min(100, Percent)) / 100
            Return Color.FromArgb(c.A, CByte(c.R + (255 - c.R) * f), CByte(c.G + (255 - c.G) * f), CByte(c.B + (255 - c.B) * f))
        End Function

        ''' <summary>Renders a visual into a picture file of the given type; False when it fails.</summary>
        Public Shared Function SaveToImage(v As FrameworkElement, FileName As String, t As EnumImageType) As Boolean
            Try
                Dim bmp As New RenderTargetBitmap(CInt(Math.Max(1, v.ActualWidth)), CInt(Math.Max(1, v.ActualHeight)), 96, 96, PixelFormats.Pbgra32)
                bmp.Render(v)
                Dim enc As BitmapEncoder
                Select Case t
                    Case EnumImageType.png : enc = New PngBitmapEncoder
                    Case EnumImageType.bmp : enc = New BmpBitmapEncoder
                    Case EnumImageType.gif : enc = New GifBitmapEncoder
                    Case EnumImageType.tiff : enc = New TiffBitmapEncoder
                    Case Else : enc = New JpegBitmapEncoder
                End Select
                enc.Frames.Add(BitmapFrame.Create(bmp))
                Using fs As New IO.FileStream(FileName, IO.FileMode.Create)
                    enc.Save(fs)
                End Using
                Return True
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is InvalidOperationException
                Return False
            End Try
        End Function

#Region "File dialog filters"

        ''' <summary>The dialog filter of the program's own file type for a class: "garleDor Name|*.ids_Name".</summary>
        Public Shared Function GetgarleDorTypeDialogFilter(TypeName As String) As String
            Dim n = If(TypeName, "").Split("."c).Last
            Return String.Format("garleDor {0}|*.ids_{0}", n)
        End Function

        Public Shared Function DialogFilterFromObject(o As Object) As String
            Return GetgarleDorTypeDialogFilter(o.GetType.FullName)
        End Function

        ''' <summary>A filter line marked as the program's ("garleDor description|*.ext").</summary>
        Public Shared Function GetgarleDorDialogFilter(f As Abstracts.DialogFilter) As String
            Return String.Format("garleDor {0}|{1}", f.Description, f.Filter)
        End Function

        ''' <summary>A plain filter line ("description (*.ext)|*.ext").</summary>
        Public Shared Function GetNormalialogFilter(f As Abstracts.DialogFilter) As String
            Return String.Format("{0} ({1})|{1}", f.Description, f.Filter)
        End Function

#End Region

    End Class

End Namespace
