' Describes the control panel box addin with a fixed title, description, GUID and Box addin type.
' The descriptor is built on the first read of AddinInfo and cached in the field after that.
' GetData only narrows the base call to ClearBoxInput.
Imports garleDor.Addin
<Serializable>
Public NotInheritable Class ClearBoxLoader
    Inherits LocalBoxAddinBase
    Private _AddinInfo As AddinClassInfo

    Public Overrides ReadOnly Property AddinInfo As AddinClassInfo
        Get
            If Me._AddinInfo Is Nothing Then
                Me._AddinInfo = New AddinClassInfo
                With Me._AddinInfo
                    .Title = "garleDor Control Panel"
                    .Description = "Manage large sets of strategy input variables from a single location."
                    .UniqueGUID = "C3588146-B445-4D14-82AB-0668AE7F2FDC"
                    .Tag = ""
                    .AddinType = AddinClassInfo.EnumAddinType.Box
                End With
            End If
            Return Me._AddinInfo
        End Get
    End Property

    Public Overloads Function GetData(e As ClearBoxInput) As BoxOutput
        Return MyBase.GetData(e)
    End Function
End Class
