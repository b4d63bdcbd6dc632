''' <summary>
''' Two enumerations: the kinds of source a value can come from, and product codes with explicitly
''' fixed numbers.
''' </summary>
Public Enum E_ValueType
    EVT_Specific
    EVT_DateToken
    EVT_DataColumn
    EVT_List
    EVT_Bit
    EVT_Filter
    EVT_InputFilter
    EVT_SessionParameter
    EVT_AllValues
End Enum

Public Enum GarlanixProducts
    Info_Server = 110102
    Info_Studio_And_Server = 110201
    Report = 110101
    AdHoc = 110301
    ETL = 110401
    Product_Trial = 101
End Enum
