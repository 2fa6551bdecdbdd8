' Stores a titled plan with creation and modification times and a map of question numbers to
' yes/no answers. The answers are saved as "Q" elements, each with id and value attributes, inside
' a "Questions" element, and Load reads them back. Title and Modfied raise change notifications so
' bound views update.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Namespace Abstracts

    <Serializable()>
    Public Class Plan
        Inherits BaseAbstract

        Public _Title As String

        ''' <summary>
        ''' Both timestamps start at the local time the object is created, including objects created
        ''' only to be loaded.
        ''' </summary>
        Public Property Created As DateTime = Now

        Private _Modfied As DateTime = Now

        Public Questions As New Dictionary(Of Integer, Boolean)

        Public Sub New()

        End Sub

        Public Sub New(e As XElement)

            Load(e)

        End Sub

        Public Property Title As String
            Get
                Return _Title
            End Get
            Set(value As String)
                _Title = value
                Me.NotifyChange("Title")
            End Set
        End Property

        Public Property Modfied As DateTime
            Get
                Return _Modfied
            End Get
            Set(value As DateTime)
                _Modfied = value
                Me.NotifyChange("Modfied")
            End Set
        End Property

        ''' <summary>
        ''' Hidden from binding and generated fields. Save writes only the Questions map, so this
        ''' count isn't saved here.
        ''' </summary>
        <Bindable(False)>
        <Display(AutoGenerateField:=False)>
        Public Property TotalQuestions As Integer

        Public Sub AddQuestionValue(Key As Integer, b As Boolean)

            ' Works as an upsert: setting key 3 to True and then False leaves a single entry, 3 =
            ' False.
            If Questions.ContainsKey(Key) Then
                Questions(Key) = b
            Else
                Questions.Add(Key, b)
            End If

        End Sub

        Public Overrides Function Save() As XElement
            Dim b As XElement = MyBase.Save
            Dim c As XElement = CreateNewByName("Questions")
            Dim d As XElement

            For Each f In Questions
                d = CreateNewByName("Q")
                SaveAttributeShared(d, "id", CStr(f.Key))
                ' CStr of a Boolean writes "True" or "False", which CBool in Load parses back.
                SaveAttributeShared(d, "value", CStr(f.Value))
                c.Add(d)
            Next

            b.Add(c)

            Return b

        End Function

        Public Overrides Sub Load(e As XElement)
            MyBase.Load(e)

            Try

                If e.Element("Questions") Is Nothing = False Then

                    For Each c In e.Element("Questions").Elements
                        ' Uses Add rather than the indexer, so a duplicate id, or loading into a
                        ' plan that already holds that id, throws. The catch then stops the loop,
                        ' keeping only the entries read so far.
                        Questions.Add(CInt(LoadAttributeShared(c, "id", Nothing)), CBool(LoadAttributeShared(c, "value", Nothing)))
                    Next

                End If

            Catch ex As Exception

            End Try

        End Sub

    End Class

End Namespace
