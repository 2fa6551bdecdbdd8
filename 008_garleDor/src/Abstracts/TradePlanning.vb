' A trade plan built on Plan that holds a position type, a list of dated events and a trade
' calculator. The plan listens to the calculator's OnUpdate event and resets the position type
' from the stop and entry prices. Save appends a Math element with the calculator and an Events
' element with each event to the base XML. Load reads both back and silently ignores any failure.
' TradePlanEvent is a small dated record that can be built straight from XML.
Imports System.Linq

Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Namespace Abstracts


    <Serializable()>
    Public NotInheritable Class TradePlan
        Inherits Plan


        Enum EnumTopics
            noneSet
            Goals
            ''' <summary>
            ''' Questionaire is fixed at 3, so no member has the value 2.
            ''' </summary>
            Questionaire = 3
        End Enum



        <Bindable(False), Display(AutoGenerateField:=False)>
        Public Property LastTopic As EnumTopics = EnumTopics.noneSet

        Enum EnumPostionType
            ''' <summary>
            ''' The values start at 1, so the enum's default of 0 matches no member. The field below
            ''' sets Long explicitly for that reason.
            ''' </summary>
            [Long] = 1
            [Short] = 2
        End Enum

        Private _PostionType As EnumPostionType = EnumPostionType.Long
        <Display(Name:="Type")>
        Public Property PostionType As EnumPostionType
            Get
                Return _PostionType
            End Get
            Set(ByVal v As EnumPostionType)
                Me._PostionType = v
                Me.NotifyChange("PostionType")
            End Set
        End Property


        Public Sub New()
            MyBase.New
            Title = "My New Trade Plan"
        End Sub


        <Bindable(False), Display(AutoGenerateField:=False)>
        Public Property Events As New List(Of TradePlanEvent)

        <Bindable(False), Display(AutoGenerateField:=False)>
        Public ReadOnly Property TradeCalc As TradeCalculatorHelper
            Get
                Return Me._TradeCalc
            End Get
        End Property
        ''' <summary>
        ''' WithEvents is what lets the Handles clause below subscribe to the calculator's OnUpdate
        ''' event.
        ''' </summary>
        Private WithEvents _TradeCalc As New TradeCalculatorHelper


        Private Sub SetEntryType()

            ' With entry 50 and stop 48 the position is Long, and with stop 52 it is Short. Equal
            ' prices give Long.
            Me.PostionType = If(Me._TradeCalc.PriceStop > Me._TradeCalc.PriceEntry, TradePlan.EnumPostionType.Short, TradePlan.EnumPostionType.Long)
        End Sub


        Public Overrides Function Save() As System.Xml.Linq.XElement

            Dim k As XElement = MyBase.Save()
            Dim Events = CreateNewByName("Events")

            ' The calculator's own XML is nested inside a Math wrapper, which Load unwraps by
            ' taking the first child.
            Dim Math = CreateNewByName("Math")

            Math.Add(Me.TradeCalc.Save)

            For Each f As TradePlanEvent In Me.Events
                Events.Add(f.Save)
            Next


            k.Add(Math)
            k.Add(Events)

            Return k

        End Function

        Public Overrides Sub Load(ByVal e As System.Xml.Linq.XElement)
            MyBase.Load(e)

            ' A bad event element ends the loop, but the events added before it stay in the list.
            ' The Math section is still attempted.
            Try
                If e.Element("Events") IsNot Nothing Then
                    For Each f As XElement In e.Element("Events").Elements
                        ' Loaded events are appended to whatever Events already holds; the list is
                        ' not cleared first.
                        Me.Events.Add(New TradePlanEvent(f))
                    Next
                End If
            Catch ex As Exception

            End Try

            Try
                If e.Element("Math") IsNot Nothing Then
                    ' Only the first child of Math is read. An empty Math makes First throw, and
                    ' the catch absorbs that.
                    Me.TradeCalc.Load(e.Element("Math").Elements.First)

                End If

            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Every calculator update re-derives the position type, so a PostionType set by hand is
        ''' overwritten on the next update.
        ''' </summary>
        Private Sub _TradeCalc_OnUpdate() Handles _TradeCalc.OnUpdate
            Me.SetEntryType()
        End Sub
    End Class

    <Serializable()>
    Public NotInheritable Class TradePlanEvent
        Inherits BaseAbstract

        Public Sub New()
            MyBase.New
        End Sub

        Public Sub New(ByVal e As XElement)
            MyBase.New
            ' Construction from XML goes through the same Load path as any other instance.
            Me.Load(e)
        End Sub

        ''' <summary>
        ''' Now is evaluated at construction, so each event is stamped with the time it was created.
        ''' </summary>
        Public Property KeyEvent As Date = Now
        Public Property GoodEvent As Boolean = True
        Public Property Title As String = ""
    End Class

End Namespace
