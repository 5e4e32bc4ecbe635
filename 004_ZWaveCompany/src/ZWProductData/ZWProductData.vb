' Holds one product record as a value type of public fields: three unsigned 16-bit identifiers
' plus descriptive text strings.
Namespace ZWProductData
    Public Structure ZWProductData
        Public Cert_ID As String
        Public MFG_ID As UInt16
        Public MFG_Prod_Type As UInt16
        Public MFG_Prod_ID As UInt16
        Public MFG_Trio As String
        Public Product_SKU As String
        Public Product_Name As String
        Public Product_Frequency As String
        Public Product_Category As String
    End Structure
End Namespace
