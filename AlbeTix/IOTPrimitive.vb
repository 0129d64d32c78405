''' <summary>
''' The root of the program's data objects: InstanceOf names the object's kind.
''' </summary>
Public Interface IOTPrimitive
    Function InstanceOf() As String
End Interface
