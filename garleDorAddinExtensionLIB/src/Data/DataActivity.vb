Namespace Data

    ''' <summary>One entry of the data activity record: on channel ChannelNameID, Key had Value.</summary>
    <Serializable()> Public Class DataActivity
        Inherits Abstracts.BaseAbstract

        Public Property ChannelNameID As String
        Public Property Value As String

        ''' <summary>Writes the entry into the channel's record (the latest value per key).</summary>
        Public Sub PublishTo(Channel As IDictionary(Of String, String))
            Channel(If(Key, "")) = Value
        End Sub

    End Class

End Namespace
