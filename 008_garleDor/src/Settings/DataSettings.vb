' Holds data-related settings for a generated data form: quote price bases for historical stock
' and option data, which trading activity to output, a SQL connection string, and string
' properties drawn as action buttons. A button press arrives in ProcessActionButton, which asks
' for OK/Cancel confirmation before handing flush work to the master application's data component.
' EndEdit raises OnEndEdit so listeners learn when the form commits an edit.
Option Explicit On
Option Strict On
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Windows
Imports garleDor.Interfaces
Imports garleDor.Abstracts
Imports garleDor.Abstracts.CommonShared
Imports garleDor.Attributes

Namespace Settings
<Serializable>
<Bindable(True)>
Public NotInheritable Class DataSettings
    Inherits ConfigSetting
    Implements IDataformSupportActionButtonResponse
    Implements IEditableObject

    ''' <summary>
    ''' Values offered for Output_Trading_Activity.
    ''' </summary>
    Enum EnumTradeActivityType
        None
        Practice
        Live
        All
    End Enum

    Event OnEndEdit()

    Public Sub BeginEdit() Implements IEditableObject.BeginEdit

    End Sub

    Public Sub CancelEdit() Implements IEditableObject.CancelEdit

    End Sub

    ''' <summary>
    ''' BeginEdit and CancelEdit keep no snapshot, so raising OnEndEdit is the only signal
    ''' subscribers get that a committed edit has happened.
    ''' </summary>
    Public Sub EndEdit() Implements IEditableObject.EndEdit
        RaiseEvent OnEndEdit()
    End Sub

    <FormSeparator("Historical Data")>
    <Display(Description:="Determines how option data is populated within historical ( chart ) data.")>
    Property Stock_and_ETF_Data_Price_Basis As EnumQuotePriceType

    <Display(Description:="Determines how option data is populated within historical ( chart ) data. Suggestion : In some cases options data may best derived from mid point or other price type than last price.")>
    Property Option_Data_Price_Basis As EnumQuotePriceType


    ''' <summary>
    ''' The string value is not read in this class; the property name, matched through NameOf in
    ''' ProcessActionButton, selects the action.
    ''' </summary>
    <FormSeparator("Data Cleaning")>
    <Display(Description:="Clears all data points from all historical data containers.")>
    <FormCustomControl(FormCustomControlAttribute.EnumCustomControl.ButtonPathBasic)>
    <ActionButton()>
    Property Clear_Historical_Data As String

    <Display(Description:="Clears all quote data.")>
    <FormCustomControl(FormCustomControlAttribute.EnumCustomControl.ButtonPathBasic)>
    <ActionButton()>
    Property Clear_Quotes As String


    <Display(Description:="Specifies the source of trading activity to output.")>
    <FormSeparator("Output")>
    Property Output_Trading_Activity As EnumTradeActivityType

    <FormSeparator(IsSpacerOnly:=True)>
    <Display(Description:="SQL Connection String.")>
    Property SQL_Connection_String As String

    <FormCustomControl(FormCustomControlAttribute.EnumCustomControl.ButtonPathBasic)>
    <Display(Description:="Initializes data-source.")>
    <ActionButton()>
    Property Initialize_Datasource As String

    <ActionButton()>
    <FormCustomControl(FormCustomControlAttribute.EnumCustomControl.ButtonPathBasic)>
    <Display(Description:="Remove all trading data from data-source.")>
    Property Clean_Datasource As String

    ''' <summary>
    ''' Because cases use NameOf, renaming a button property keeps its match, and an unmatched name
    ''' does nothing. Any exception raised while confirming or flushing is shown in an error box
    ''' rather than passed to the form.
    ''' </summary>
    Public Sub ProcessActionButton(PropertyName As String) Implements IDataformSupportActionButtonResponse.ProcessActionButton
        Try
            Select Case PropertyName
                Case NameOf(Clear_Historical_Data)
                    ' Flushing runs only when the user picks OK; Cancel leaves chart data
                    ' untouched.
                    If MessageBox.Show("Remove all chart data?", "Warning!!!", MessageBoxButton.OKCancel) = MessageBoxResult.OK Then

                        MasterHolder.GetMaster.Applications.Data.FlushAllCharts()
                    End If
                Case NameOf(Initialize_Datasource)
                Case NameOf(Clean_Datasource)
                    If MessageBox.Show("Remove all trading data from data-source?", "Warning!!!", MessageBoxButton.OKCancel) = MessageBoxResult.OK Then
                    End If
                Case NameOf(Clear_Quotes)
                    If MessageBox.Show("Remove all quote data?", "Warning!!!", MessageBoxButton.OKCancel) = MessageBoxResult.OK Then

                        MasterHolder.GetMaster.Applications.Data.FlushAllQuotes()
                    End If
            End Select

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
End Class
End Namespace
