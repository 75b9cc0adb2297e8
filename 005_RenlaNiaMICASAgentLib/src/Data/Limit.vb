' Models one usage limit of a device as a pair of job kind and color mode plus an integer Value,
' and turns those enum values into names, descriptions and a lower-case lookup key. Limits are
' built either with a default Value or from a data reader's index columns. The key property joins
' the enum names with semicolons, and LimitList stores limits under that key. Name and description
' lookups go through reflection on the nested enums, using each member's Description attribute
' when it has one.
Imports System.ComponentModel
Imports System.Reflection

''' <summary>
''' All Limit information for a Device
''' </summary>
Namespace Data
    Public Class Limit
#Region "Constructor"
        ''' <summary>
        ''' Initiate new empty Limit
        ''' </summary>
        Sub New(ByVal LimitType As LimitTypes, ByVal ColorType As ColorTypes)
            PropertyType = Limit.PropertyTypes.ColorMode
            Me.LimitType = LimitType
            PropertyType = PropertyTypes.ColorMode
            ValueType = CInt(ColorType)
            ' A new limit starts with Value 99999999 until a caller assigns a real one, for
            ' instance through LimitList.Add(limit, value).
            Value = 99999999
        End Sub

        ''' <summary>
        ''' Initiate a new Limit from the DataReader
        ''' </summary>
        ''' <param name="objReader">Data reader containing the information</param>
        Sub New(ByVal objReader As IDataReader)
            PropertyType = Limit.PropertyTypes.ColorMode
            ' Each index column is read as an integer with 0 passed as the fallback, then parsed
            ' back through its string form. So 3 becomes FAX_SEND, and a fallback of 0 gives COPY,
            ' ColorMode and Monochrome.
            LimitType = [Enum].Parse(GetType(Limit.LimitTypes), DataHelper.GetInteger(objReader, "LimitTypeIndex", 0).ToString)
            PropertyType = [Enum].Parse(GetType(Limit.PropertyTypes), DataHelper.GetInteger(objReader, "PropertyTypeIndex", 0).ToString)
            ' Enum.Parse yields a ColorTypes value, which is stored into the Integer ValueType.
            ValueType = [Enum].Parse(GetType(ColorTypes), DataHelper.GetInteger(objReader, "ValueTypeIndex", 0).ToString)
            Value = DataHelper.GetInteger(objReader, "Value", 0)
        End Sub
#End Region
#Region "Properties"

        Public Property LimitType As LimitTypes
        Public Property PropertyType As PropertyTypes
        Public Property ValueType As Integer
        Public Property Value As Integer
        ''' <summary>
        ''' Example: COPY, ColorMode and FullColor give "copy;colormode;fullcolor". A name that
        ''' resolves to Nothing contributes an empty segment. LimitList relies on this string as its
        ''' sort and lookup key.
        ''' </summary>
        Public ReadOnly Property key() As String
            Get
                Return (GetLimitTypeName() & ";" & GetPropertyTypeName() & ";" & GetColorTypeName()).ToLower
            End Get
        End Property

#End Region
#Region "Methods"

        ''' <summary>
        ''' Builds a key in the same format as key, but from name strings. It only matches a stored
        ''' limit when the parts are the enum member names; case does not matter because the result
        ''' is lower-cased.
        ''' </summary>
        Public Shared Function CreateKey(ByVal LimitType As String, ByVal PropertyType As String, ByVal ColorType As String) As String
            Return (LimitType & ";" & PropertyType & ";" & ColorType).ToLower
        End Function
        Public Function GetLimitTypeName() As String
            Return GetEnumName(CInt(LimitType), GetType(LimitTypes))
        End Function
        Public Function GetPropertyTypeName() As String
            Return GetEnumName(CInt(PropertyType), GetType(PropertyTypes))
        End Function
        Public Function GetLimitTypeDescription() As String
            Return GetEnumDescription(CInt(LimitType), GetType(LimitTypes))
        End Function
        Public Function GetColorTypeDescription() As String
            Return GetEnumDescription(ValueType, GetType(ColorTypes))
        End Function
        Public Function GetColorTypeName() As String
            Return GetEnumName(ValueType, GetType(ColorTypes))
        End Function
        ''' <summary>
        ''' Returns the enum member name for the number, or Nothing when the type has no field of
        ''' that name.
        ''' </summary>
        Private Function GetEnumName(ByVal value As Integer, ByVal Type As Type) As String
            Dim fi As FieldInfo
            fi = Type.GetField(Type.GetEnumName(value))
            If fi Is Nothing Then
                Return Nothing
            Else
                Return Type.GetEnumName(value)
            End If
        End Function
        Private Function GetEnumDescription(ByVal value As Integer, ByVal Type As Type) As String
            Dim fi As FieldInfo
            fi = Type.GetField(Type.GetEnumName(value))
            If fi Is Nothing Then
                Return Nothing
            Else
                Return GetEnumDescription(Type.GetField(Type.GetEnumName(value)))
            End If
        End Function
        ''' <summary>
        ''' Reads the first Description attribute of the enum field, e.g. "Doc Filing Print" for
        ''' DOC_FILING_PRINT, and falls back to the bare field name when the member has none.
        ''' </summary>
        Private Function GetEnumDescription(ByVal field As FieldInfo) As String
            Dim oDescriptionAttributes() As Object
            oDescriptionAttributes = field.GetCustomAttributes(GetType(DescriptionAttribute), False)
            If oDescriptionAttributes.Length > 0 Then
                Return CType(oDescriptionAttributes(0), DescriptionAttribute).Description
            Else
                Return field.Name
            End If
        End Function
#End Region
#Region "Enums"
        ''' <summary>
        ''' Members take implicit values from 0 (Monochrome) to 4 (FullColor). The stored
        ''' ValueTypeIndex column is read against these numbers, so reordering members changes the
        ''' meaning of saved rows.
        ''' </summary>
        Public Enum ColorTypes
            <Description("Monochrome")>
            Monochrome
            <Description("Single Color")>
            SingleColor
            <Description("Dual Color")>
            DualColor
            <Description("Triple Color")>
            TripleColor
            <Description("Full Color")>
            FullColor
        End Enum

        ''' <summary>
        ''' COPY is 0 and SCAN_TO_HDD is 9, and LimitTypeIndex values are parsed against this order.
        ''' </summary>
        Public Enum LimitTypes
            <Description("Copy")>
            COPY
            <Description("Print")>
            PRINT
            <Description("List Print")>
            LIST_PRINT
            <Description("Fax Send")>
            FAX_SEND
            <Description("Fax 2 Send")>
            FAX2_SEND
            <Description("Fax 3 Send")>
            FAX3_SEND
            <Description("I-Fax Send")>
            I_FAX_SEND
            <Description("Scanner")>
            SCANNER
            <Description("Doc Filing Print")>
            DOC_FILING_PRINT
            <Description("Scan to HDD")>
            SCAN_TO_HDD
        End Enum

        Public Enum PropertyTypes
            <Description("Color Mode")>
            ColorMode
        End Enum
#End Region
    End Class
End Namespace
