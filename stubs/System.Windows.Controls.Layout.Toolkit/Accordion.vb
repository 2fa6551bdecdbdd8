' Stand-in for the WPF Toolkit's Accordion (not served): its AccordionItems stacked one above the other.
Public Class Accordion
    Inherits ItemsControl
End Class
