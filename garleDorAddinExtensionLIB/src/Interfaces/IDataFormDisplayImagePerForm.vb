Namespace Interfaces

    ''' <summary>
    ''' An object that shows an image beside its data form.
    ''' </summary>
    Public Interface IDataFormDisplayImagePerForm

        Function GetImageDisplayDetailsPerForm(e As Addin.AddinClassInfo) As Addin.ImageDisplayDetails
    End Interface

End Namespace
