Namespace Addin

    ''' <summary>
    ''' The picture the data form shows beside an input: from a file path, a packed resource or a
    ''' bitmap the input drew (DirectBitmap, cached as a file under Key), with an optional tooltip.
    ''' </summary>
    Public Class ImageDisplayDetails

        Public Enum EnumImageSourceMode
            None = 0
            Path
            Resource
            DirectBitmap
        End Enum

        Public Property ImageSourceMode As EnumImageSourceMode
        Public Property ImagePath As String
        Public Property Bitmap As System.Drawing.Bitmap
        Public Property ToolTip As String
        ''' <summary>Names the cache file of a drawn bitmap (the add-in's GUID, say).</summary>
        Public Property Key As String = "image"

        Public ReadOnly Property HasToolTip As Boolean
            Get
                Return Not String.IsNullOrEmpty(ToolTip)
            End Get
        End Property

        Public ReadOnly Property CanDisplayImage As Boolean
            Get
                Select Case ImageSourceMode
                    Case EnumImageSourceMode.DirectBitmap
                        Return Bitmap IsNot Nothing
                    Case EnumImageSourceMode.Path
                        Return ImagePath <> Nothing AndAlso IO.File.Exists(ImagePath)
                    Case EnumImageSourceMode.Resource
                        Return ImagePath <> Nothing
                    Case Else
                        Return False
                End Select
            End Get
        End Property

        ''' <summary>The cache file of a drawn bitmap (in the temp folder, one file per key); the folder is made.</summary>
        Public Function GetCachedImagePath() As String
            Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "garleDor", "DataFormImages")
            IO.Directory.CreateDirectory(folder)
            Return IO.Path.Combine(folder, String.Join("_", Key.Split(IO.Path.GetInvalidFileNameChars())) & ".png")
        End Function

        ''' <summary>Writes a drawn bitmap to its cache file, or removes the file when there is nothing to show.</summary>
        Public Sub CreateRemoveImagePlaceHolderAsNeed()
            Dim p = GetCachedImagePath()
            If ImageSourceMode = EnumImageSourceMode.DirectBitmap AndAlso Bitmap IsNot Nothing Then
                Bitmap.Save(p, System.Drawing.Imaging.ImageFormat.Png)
            ElseIf IO.File.Exists(p) Then
                IO.File.Delete(p)
            End If
        End Sub

        ''' <summary>The image to show, Nothing when none can be made.</summary>
        Public Function GetImageSource() As ImageSource
            If Not CanDisplayImage Then Return Nothing
            Select Case ImageSourceMode
                Case EnumImageSourceMode.DirectBitmap
                    Return New BitmapImage(New Uri(GetCachedImagePath()))
                Case EnumImageSourceMode.Resource
                    Return New BitmapImage(New Uri(ImagePath, UriKind.RelativeOrAbsolute))
                Case Else
                    Return New BitmapImage(New Uri(IO.Path.GetFullPath(ImagePath)))
            End Select
        End Function

    End Class

End Namespace
