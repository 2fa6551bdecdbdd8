''' <summary>
''' Marks an input of Swing_Point_Solutions_Input's solutions that runs another add-in's output
''' through the swing point signals.
''' </summary>
Public Interface ISwing_Point_Solution
End Interface
