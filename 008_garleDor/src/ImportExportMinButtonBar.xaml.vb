' Provides a small toolbar of import, export, copy and paste buttons. Each press is reported
' through one event that carries a ButtonTypes value, leaving the actual work to the host. Each
' button is shown or hidden through its own Boolean property, which reads and writes that button's
' Visibility directly.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public NotInheritable Class ImportExportMinButtonBar
    Inherits UserControl

    Public Enum ButtonTypes
        Import
        Export
        Copy
        Paste
    End Enum

    ''' <summary>
    ''' Raised from MouseLeftButtonDown handlers, so it fires when the button is pressed, not on a
    ''' full click.
    ''' </summary>
    Public Event OnToolButtonClick(e As ButtonTypes)

    Private m_SubjectTitle As String


    Public Property SubjectTitle As String
        Get
            Return m_SubjectTitle
        End Get
        Set(value As String)
            m_SubjectTitle = value
        End Set
    End Property


    ''' <summary>
    ''' The control named BtnLoad is the one that maps to Import.
    ''' </summary>
    Private Sub BtnImport_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles BtnLoad.MouseLeftButtonDown
        RaiseEvent OnToolButtonClick(ButtonTypes.Import)
    End Sub

    Private Sub BtnSave_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles BtnSave.MouseLeftButtonDown
        RaiseEvent OnToolButtonClick(ButtonTypes.Export)
    End Sub

    Private Sub BtnPaste_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles BtnPaste.MouseLeftButtonDown
        RaiseEvent OnToolButtonClick(ButtonTypes.Paste)
    End Sub

    Private Sub BtnCopy_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles BtnCopy.MouseLeftButtonDown
        RaiseEvent OnToolButtonClick(ButtonTypes.Copy)
    End Sub

    Public Property ShowSaveButton As Boolean
        Get
            ' Returns True only when the button is Visible, so a Hidden button and a Collapsed
            ' button both read as False.
            Return Me.BtnSave.Visibility = Visibility.Visible
        End Get
        Set(value As Boolean)
            Me.BtnSave.Visibility = UIHelper.ToVisibilityCollasped(value)
        End Set
    End Property

    Public Property ShowImportButton As Boolean
        Get
            ' Import is shown or hidden through BtnLoad, the same control that the Import handler
            ' listens to.
            Return Me.BtnLoad.Visibility = Visibility.Visible
        End Get
        Set(value As Boolean)
            Me.BtnLoad.Visibility = UIHelper.ToVisibilityCollasped(value)
        End Set
    End Property

    Public Property ShowPasteButton As Boolean
        Get
            Return Me.BtnPaste.Visibility = Visibility.Visible
        End Get
        Set(value As Boolean)
            Me.BtnPaste.Visibility = UIHelper.ToVisibilityCollasped(value)
        End Set
    End Property

    Public Property ShowCopyButton As Boolean
        Get
            Return Me.BtnCopy.Visibility = Visibility.Visible
        End Get
        Set(value As Boolean)
            Me.BtnCopy.Visibility = UIHelper.ToVisibilityCollasped(value)
        End Set
    End Property
End Class
