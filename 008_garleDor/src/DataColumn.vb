' Describes a table column by its header text, display position and width, with validity and sort
' order taken from the header.
Imports garleDor.Abstracts

Public NotInheritable Class DataColumn
    Inherits BaseAbstract

#Region "Constructor"

    Public Sub New()

    End Sub

    Public Sub New(ByVal iHeader As String)
        Header = iHeader
    End Sub

#End Region

#Region "BaseAbstract"
    Public Overrides Function IsValid() As Boolean
        ' VB treats an empty string as equal to Nothing here, so an empty header is invalid too.
        Return Me.Header <> Nothing
    End Function
#End Region

#Region "Overrides"
    Public Overrides Function CompareTo(ByVal other As BaseAbstract) As Integer
        ' Arguments are reversed, so sorting is descending and ignores case: this "a" against
        ' other "B" gives a positive result. A non-DataColumn argument throws.
        Return String.Compare(
            DirectCast(other, DataColumn).Header,
            Header,
            StringComparison.InvariantCultureIgnoreCase
            )
    End Function
#End Region

#Region "Public properties"
    Public Property DisplayIndex As Int32
    Public Property Header As String
#End Region

#Region "fields"
    Public Width As Single
#End Region

End Class
