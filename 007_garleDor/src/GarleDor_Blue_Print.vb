''' <summary>
''' Hosts a pattern builder inside a platform add-in window and describes that window to the
''' platform. The constructor hands the window's garleDor reference to PatternBuilder1. Both
''' read-only overrides build their settings object once, on first access, and return the cached
''' instance afterwards. AddinInfo reads its title from WindowSetup, so the first AddinInfo call
''' also creates the window setup.
''' </summary>
Public NotInheritable Class garleDor_Blue_Print
    Inherits garleDor.Addin.AddInPlatformWindow

#Region " Constructors & Custom Variables "

    Private _AddinInfo As garleDor.Addin.AddinClassInfo
    Private _AddInWindowSetup As Abstracts.WindowsSetup

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        PatternBuilder1.garleDor = Me.garleDor

    End Sub

#End Region

#Region " Place your Addin Variables Here "

#End Region

#Region " MUST OVERRIDE PROPERTIES "

    ' This is a MUST OVERRIDE Proproerty.
    Public Overrides ReadOnly Property AddinInfo() As garleDor.Addin.AddinClassInfo
        Get
            If _AddinInfo Is Nothing Then
                _AddinInfo = New garleDor.Addin.AddinClassInfo
                With _AddinInfo
                    .UniqueGUID = "81C1F2F7-B7C1-4AAF-8883-5B6D0F70E4F1"
                    ' Windowsetup resolves to WindowSetup because VB names ignore case, so the
                    ' add-in title always matches the window title.
                    .Title = Windowsetup.Title
                    .AddinType = Global.garleDor.Addin.AddinClassInfo.EnumAddinType.Win_Form

                End With
            End If
            Return _AddinInfo

        End Get
    End Property

    Public Overrides ReadOnly Property WindowSetup() As Abstracts.WindowsSetup
        Get
            If _AddInWindowSetup Is Nothing Then
                _AddInWindowSetup = New Abstracts.WindowsSetup
                With _AddInWindowSetup
                    .Width = 300
                    .Height = 300
                    .MinHeight = 300
                    .MinWidth = 300
                    .CanResize = True
                    .SavesToLayout = True
                    .Title = "garleDor Blue Print"

                End With
            End If
            Return _AddInWindowSetup
        End Get
    End Property

#End Region

#Region " Some dev specific code "


#End Region


#Region " Helper Functions "

#End Region

#Region " Open/Close functions "

#End Region

#Region " Generic Window Events Handling Here "

#End Region
 
End Class
