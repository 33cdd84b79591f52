''' <summary>
''' Numeric codes for node kinds, node states and logged value kinds; Node.FormatNodeValue branches
''' on LogValueTypes.
''' </summary>
Public Enum NodeTypes As Integer
    StateNode = 10
    ValueNode = 20
End Enum
Public Enum NodeStates As Integer
    Normal = 0
    ALARM = 100000
    ALARM_VORALARM = 100001
    STOERUNG = 200000
    ABSCHALTUNG = 300000
    AUSGELOEST = 400000
    WARTUNG = 500000
End Enum
Public Enum LogValueTypes As Integer
    [Integer] = 1
    Float = 2
    [String] = 3
    Bool = 4
End Enum
