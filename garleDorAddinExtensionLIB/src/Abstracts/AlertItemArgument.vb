Namespace Abstracts

    ''' <summary>Where an alert goes and which sound it plays, as chosen on the alert form.</summary>
    Public Class AlertItemArgument

        Public Property AlertTarget As AlertItem.EnumAlertTarget
        Public Property AlertSound As AlertItem.EnumSounds

    End Class

End Namespace
