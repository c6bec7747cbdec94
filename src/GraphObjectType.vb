''' <summary>
''' The kind of a graph object, one member per class in TORTERIOGraphObjects.
''' </summary>
Public Enum GraphObjectType
    PolyLine
    Hatch
    Line
    Circle
    Ellipse
    Arc
    EllipticalArc
    Icon
    Text
    SingleText
    Attribute
    GroupDefinition
    GroupInstance
    ScriptIcon
    View
End Enum
