' Declares the raw arrays and indexes that a technical input exchanges with an internal
' calculation. Going in are volume, high, low, open and close arrays plus a start and end index.
' Coming out are a begin index, a length, double and integer result arrays, and an object array.
' Every member is marked HideFormMember.
Option Strict On

Imports garleDor.Attributes

Namespace Interfaces

#Region " ISupportInternalTechnicalInputsAndOuput "

    Public Interface ISupportInternalTechnicalInputsAndOuput
        <HideFormMember()> Property In_VolumeValues As Double()
        <HideFormMember()> Property In_HighValues As Double()
        <HideFormMember()> Property In_LowValues As Double()
        <HideFormMember()> Property In_OpenValues As Double()
        <HideFormMember()> Property In_CloseValues As Double()
        <HideFormMember()> Property In_StartIndex As Integer
        <HideFormMember()> Property In_EndIndex As Integer
        <HideFormMember()> Property Out_BeginIndex As Integer
        <HideFormMember()> Property Out_ValuesLength As Integer
        <HideFormMember()> Property Out_ReturnValues As Double()
        <HideFormMember()> Property Out_ReturnValuesInteger As Integer()
        <HideFormMember()> Property OutputData As Object()
    End Interface

#End Region '' ISupportInternalTechnicalInputsAndOuput

End Namespace
