''' <summary>
''' Holds one logged sample: its value, a type tag saying how to read it, and its timestamp, all set
''' by the constructor.
''' </summary>
Public Class LogValues

    Public Property ValueType As LogValueTypes
    Public Property Value As Object
    Public Property ValueTime As DateTime

    Public Sub New(ValueType As LogValueTypes, Value As Object, ValueTime As Date)
        Me.ValueType = ValueType
        Me.Value = Value
        Me.ValueTime = ValueTime
    End Sub

End Class
