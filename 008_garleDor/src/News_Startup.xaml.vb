Imports garleDor.Interfaces

''' <summary>
''' Start-up panel for the news tool. It holds no layout state, so LoadLayout and SaveLayout are
''' left empty but must stay because ILayout requires them.
''' </summary>
Public NotInheritable Class News_Startup
    Implements ILayout
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#Region "Layout Information"
    ''' <summary>
    '''Load all layout information for this control from XElement e
    ''' </summary>
    ''' <param name="e">Layout information for this object is held in memory on Layout manager and when
    ''' a new layout is loaded this routine will be called on all previously created objects and they 
    ''' should implement saves of their specific layout items below.
    ''' </param>
    Public Sub LoadLayout(ByVal e As System.Xml.Linq.XElement) Implements ILayout.LoadLayout

    End Sub
    ''' <summary>
    '''Save all layout information for this control into XElement e
    ''' </summary>
    ''' <param name="e">Layout information for this object is held in memory on Layout manager and when
    ''' a new layout is loaded this routine will be called on all previously created objects and they 
    ''' should implement saves of their specific layout items below.
    ''' </param>
    Public Sub SaveLayout(ByVal e As System.Xml.Linq.XElement) Implements ILayout.SaveLayout

    End Sub
#End Region

End Class
