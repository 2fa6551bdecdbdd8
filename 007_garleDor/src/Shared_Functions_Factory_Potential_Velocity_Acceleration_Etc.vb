''' <summary>
''' Two enums choosing comparison modes: absolute or signed change from the previous value, and the
''' analysis type.
''' </summary>
Public Enum EnumCurent_To_Previous
    Absolute_Difference = 0
    Difference = 1
End Enum

Public Enum EnumLevel_1_AnalysisTypes
    Single_Data_Point = 0
    Data_Point_1_Divided_By_Data_Point_2 = 1
    Curent_To_Previous = 2
End Enum
