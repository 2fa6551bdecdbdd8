Imports alreLix.Abstracts
Imports System.Windows
Imports System.Windows.Threading

''' Note: In order to recognize the Application Class by the Designer
'''       and have a chance to show it in the Toolbox during development phase,
'''       and also handle the Application Section with its resources, define it as
'''       partial using XAML
Partial Public Class Application

End Class
