' Root application that holds a trading application, built on demand, and a current owner GUID
' string.
Imports SylaTro
Imports garleDor.Core
Imports garleDor.Linx

Namespace AIRS

    <Serializable>
    Public NotInheritable Class AIRS_RootApplication
        Inherits BaseApplication

#Region "Constructors"
        Public Sub New(ByVal e As MasterApplication)
            MyBase.New(e)
        End Sub
#End Region

#Region "Properties"
        Private _Trading As AIRS.Applications.AIRS_TradingApplication
        ''' <summary>
        ''' Built from Master on first read and kept in _Trading, so every later read returns the
        ''' same instance.
        ''' </summary>
        Public ReadOnly Property Trading As AIRS.Applications.AIRS_TradingApplication
            Get
                If _Trading Is Nothing Then _Trading = New AIRS.Applications.AIRS_TradingApplication(Master)
                Return _Trading
            End Get
        End Property
        Public Property CurrentOwnerItemGUID As String

#End Region

    End Class

End Namespace
