' Marker attribute with no members; only methods carrying it count as dispatchable commands.
Namespace CommandLine.Attributes
<Serializable> Public NotInheritable Class CommnadlineMethodAttribute
    Inherits System.Attribute

End Class
End Namespace
