Option Explicit On
Option Strict Off

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Data.SqlServerCe
Imports System.ComponentModel


''' <summary>
''' Holds only designer-built content; this class adds no behavior.
''' </summary>
Public NotInheritable Class OrderPreviewTree


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.


    End Sub


End Class
