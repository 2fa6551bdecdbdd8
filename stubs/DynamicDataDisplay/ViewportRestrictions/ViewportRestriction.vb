' Stand-in for DynamicDataDisplay's ViewportRestriction (not served): a rule that bends the data
' rectangle a viewport is asked to show.
Namespace ViewportRestrictions
    Public MustInherit Class ViewportRestriction
        Public Event Changed As EventHandler

        Public MustOverride Function Apply(previousDataRect As DataRect, proposedDataRect As DataRect, viewport As Viewport2D) As DataRect

        Protected Sub RaiseChanged()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace
