Namespace Addin

    ''' <summary>
    ''' The root of every add-in solution class: it names its catalogue entry (AddinInfo) and reaches
    ''' the program through its connection. The host creates the solution, hands the connection to
    ''' the input and calls the solution's GetData(input) late-bound.
    ''' </summary>
    <Serializable()> Public MustInherit Class AddinBase : Implements IgarleDorAddin

        <NonSerialized()> Private _Connection As AddInConnection

        Public MustOverride ReadOnly Property AddinInfo As AddinClassInfo Implements Interfaces.IAddinClassInfo.AddinInfo

        ''' <summary>
        ''' The program's services. Unless set, it is the connection the host last handed an input
        ''' (the host hands it only to inputs).
        ''' </summary>
        Public Property AddinConnection As AddInConnection
            Get
                Return If(_Connection, AddInConnection.Current)
            End Get
            Set(value As AddInConnection)
                _Connection = value
            End Set
        End Property

        ''' <summary>The current time: the program's, which a back test sets to its simulated time.</summary>
        Public ReadOnly Property Now As Date
            Get
                Dim c = AddinConnection
                Dim d = If(c Is Nothing, Nothing, c.DataSourceContext)
                Return If(d Is Nothing, Date.Now, d.CurrentTime)
            End Get
        End Property

        ''' <summary>The title the host shows for the solution.</summary>
        Public Overridable Function GetSolutionTitle() As String
            Dim a = AddinInfo
            Return If(a Is Nothing, Me.GetType.Name, a.Title)
        End Function

    End Class

End Namespace
