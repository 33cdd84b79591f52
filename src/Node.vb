''' <summary>
''' Holds one node's identity, parent link, kind, current value with timestamp, and a list of logged
''' samples, and turns the current value into display text. NodeValueFormattedShort and
''' NodeValueFormattedLong both pass the node's own Value and ValueType to FormatNodeValue. That
''' function also reads Scale, ValueDisplayFormat, Unit and UnitLong from the node, so set those
''' before reading the text.
''' </summary>
Public Class Node
    Private m_SourceId As Integer
    Private m_NodeId As Integer
    Private m_ParentNodeId As Integer
    Private m_Name As String
    Private m_DisplayName As String
    Private m_Description As String
    Private m_NodeType As NodeTypes
    Private m_ValueType As LogValueTypes
    Private m_Value As Object
    Private m_ValueTime As Date
    Private m_HID As String

    ''' <summary>
    ''' Starts as an empty list for every node; the LogValues setter can replace it with another
    ''' list or with Nothing.
    ''' </summary>
    Private m_LogValues As New List(Of LogValues)

    ''' <summary>
    ''' Leaves ValueType at 0, which matches no LogValueTypes member, so FormatNodeValue takes its
    ''' string branch until ValueType is set; ParentNodeId stays 0.
    ''' </summary>
    Public Sub New(sourceId As Integer, name As String, displayName As String, description As String, nodeType As NodeTypes)
        m_SourceId = sourceId
        m_Name = name
        m_DisplayName = displayName
        m_Description = description
        m_NodeType = nodeType
    End Sub

    ''' <summary>
    ''' Same as the first constructor but also sets ValueType, which decides how FormatNodeValue
    ''' renders Value.
    ''' </summary>
    Public Sub New(sourceId As Integer, name As String, displayName As String, description As String, nodeType As NodeTypes, valueType As LogValueTypes)
        m_SourceId = sourceId
        m_Name = name
        m_DisplayName = displayName
        m_Description = description
        m_ValueType = valueType
        m_NodeType = nodeType
    End Sub

    ''' <summary>
    ''' Only constructor that sets ParentNodeId; ValueType stays 0 here as in the first constructor.
    ''' </summary>
    Public Sub New(sourceId As Integer, parentId As Integer, name As String, displayName As String, description As String, nodeType As NodeTypes)
        m_SourceId = sourceId
        m_ParentNodeId = parentId
        m_Name = name
        m_DisplayName = displayName
        m_Description = description
        m_NodeType = nodeType
    End Sub

    Public Property SourceId As Integer
        Get
            Return m_SourceId
        End Get
        Set(value As Integer)
            m_SourceId = value
        End Set
    End Property


    ''' <summary>
    ''' No constructor assigns NodeId, so it reads 0 until set through this property.
    ''' </summary>
    Public Property NodeId As Integer
        Get
            Return m_NodeId
        End Get
        Set(value As Integer)
            m_NodeId = value
        End Set
    End Property

    Public Property ParentNodeId As Integer
        Get
            Return m_ParentNodeId
        End Get
        Set(value As Integer)
            m_ParentNodeId = value
        End Set
    End Property

    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            m_Name = value
        End Set
    End Property

    Public Property DisplayName As String
        Get
            Return m_DisplayName
        End Get
        Set(value As String)
            m_DisplayName = value
        End Set
    End Property

    Public Property Description As String
        Get
            Return m_Description
        End Get
        Set(value As String)
            m_Description = value
        End Set
    End Property

    Public Property NodeType As NodeTypes
        Get
            Return m_NodeType
        End Get
        Set(value As NodeTypes)
            m_NodeType = value
        End Set
    End Property

    Public Property ValueType As LogValueTypes
        Get
            Return m_ValueType
        End Get
        Set(value As LogValueTypes)
            m_ValueType = value
        End Set
    End Property


    Public Property Value As Object
        Get
            Return m_Value
        End Get
        Set(value As Object)
            m_Value = value
        End Set
    End Property

    Public Property ValueTime As DateTime
        Get
            Return m_ValueTime
        End Get
        Set(value As DateTime)
            m_ValueTime = value
        End Set
    End Property

    Public Property HID As String
        Get
            Return m_HID
        End Get
        Set(value As String)
            m_HID = value
        End Set
    End Property

    Public Property LogValues As List(Of LogValues)
        Get
            Return m_LogValues
        End Get
        Set(value As List(Of LogValues))
            m_LogValues = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the short Unit suffix; NodeValueFormattedLong differs only by asking for UnitLong.
    ''' </summary>
    Public ReadOnly Property NodeValueFormattedShort As String
        Get
            Return FormatNodeValue(Value, ValueType, False)
        End Get
    End Property

    Public ReadOnly Property NodeValueFormattedLong As String
        Get
            Return FormatNodeValue(Value, ValueType, True)
        End Get
    End Property

    ''' <summary>
    ''' Takes value and valueType as arguments but reads Scale, ValueDisplayFormat, Unit and
    ''' UnitLong from this node, so any value passed in is formatted with this node's settings.
    ''' </summary>
    Public Function FormatNodeValue(value As Object, valueType As LogValueTypes, longUnit As Boolean) As String
        Dim tmpStr As String = ""

        If valueType = LogValueTypes.Integer OrElse valueType = LogValueTypes.Float Then
            ' If(Scale, 1D) treats a missing scale as 1, and the multiplication is late-bound on
            ' Object. A Nothing or empty format falls back to "N2" because VB compares Nothing as
            ' equal to String.Empty. Example: value 12.345 with Scale 10 gives 123.45, which "N2"
            ' shows with two decimals in the current culture's separators.
            tmpStr = Format(value * If(Scale, 1D), If(ValueDisplayFormat <> String.Empty, ValueDisplayFormat, "N2"))
        ElseIf valueType = LogValueTypes.Bool Then
            ' CBool throws InvalidCastException for values it cannot convert, such as a
            ' non-boolean string.
            tmpStr = If(CBool(value), "Ja", "Nein")
        Else
            ' Covers String and any unset or unknown ValueType, such as the 0 left by the first
            ' and third constructors.
            tmpStr = CType(value, String)
        End If

        ' A Nothing or empty Unit adds no suffix, even when longUnit asks for UnitLong. Example:
        ' "123.45" with Unit "kW" becomes "123.45 kW".
        If Unit <> String.Empty Then
            tmpStr = tmpStr & " " & If(longUnit, UnitLong, Unit)
        End If
        Return tmpStr
    End Function

    Private m_Unit As String
    Public Property Unit As String
        Get
            Return m_Unit
        End Get
        Set(value As String)
            m_Unit = value
        End Set
    End Property

    Private m_UnitLong As String
    Public Property UnitLong As String
        Get
            Return m_UnitLong
        End Get
        Set(value As String)
            m_UnitLong = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing means no scaling; FormatNodeValue then multiplies the value by 1.
    ''' </summary>
    Private m_Scale As Decimal?
    Public Property Scale As Decimal?
        Get
            Return m_Scale
        End Get
        Set(value As Decimal?)
            m_Scale = value
        End Set
    End Property

    ''' <summary>
    ''' Numeric format string handed to Format, such as "N0" or "0.000"; only Integer and Float
    ''' values use it.
    ''' </summary>
    Private m_ValueDisplayFormat As String
    Public Property ValueDisplayFormat As String
        Get
            Return m_ValueDisplayFormat
        End Get
        Set(value As String)
            m_ValueDisplayFormat = value
        End Set
    End Property


End Class
