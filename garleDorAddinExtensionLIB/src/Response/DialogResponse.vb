Namespace Response

    ''' <summary>What a dialog returned: how it was closed and the data chosen in it.</summary>
    Public Class DialogResponse(Of T)
        Inherits GenericResponse(Of T)

        Public Property DialogResult As System.Windows.Forms.DialogResult = System.Windows.Forms.DialogResult.None

        Public Sub New()
        End Sub

        Public Sub New(Data As T)
            MyBase.New(Data)
        End Sub

    End Class

End Namespace
