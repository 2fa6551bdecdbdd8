'Interaction logic for IBPreLogonForm.xaml

#Region " Pre Logon Form "
Partial Public NotInheritable Class IBPreLogonForm
   Inherits System.Windows.Controls.UserControl
   Public Sub New()

      ' This call is required by the designer.
      InitializeComponent()

      ' Add any initialization after the InitializeComponent() call.

   End Sub
#Region " Winform Section "

   ''' <summary>
   ''' Returns the DataForm1 declared in the XAML, which exists once InitializeComponent has run in
   ''' the constructor.
   ''' </summary>
   Public ReadOnly Property Form As DataForm
      Get
         Return Me.DataForm1
      End Get
   End Property

#End Region 'Winform Section

End Class

#End Region 'Pre Logon Form
