''' <summary> Interaction logic for AddinInfoHelper.xaml </summary>
Partial Public NotInheritable Class AddinInfoHelper
#Region "Public Methods"

    ''' <summary> Initializes a new instance of the AddinInfoHelper class.</summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    Public Sub SetAddin(info As Addin.AddinClassInfo)
        ' Null info becomes an empty instance, so the fields are still set instead of throwing.
        If info Is Nothing Then
            info = New Addin.AddinClassInfo
            info.Title = Nothing
        End If
        SettingsLabel.Text = info.Title
        SettingsDescription.Text = info.Description
        QuickInfoHelper1.TipURL = info.QuickInfoURL
    End Sub

    Public Sub SetTitle(title As String)

        ' A fresh instance means any earlier description and link are replaced.
        Dim info = New Addin.AddinClassInfo

        info.Title = title

        SetAddin(info)
    End Sub

#End Region

End Class
