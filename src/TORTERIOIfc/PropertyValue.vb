Namespace TORTERIOIfc

    ''' <summary>
    ''' One IFC property of an element. Only Value can be changed.
    ''' </summary>
    Public Class PropertyValue

        ''' <summary>Property set and name joined, e.g. "ID-Daten_HID".</summary>
        Public ReadOnly Property Key As String
        Public Property Value As String
        Public ReadOnly Property Name As String
        ''' <summary>The property set, e.g. "ID-Daten".</summary>
        Public ReadOnly Property Group As String
        Public ReadOnly Property Unit As String
        Public ReadOnly Property TypeName As String

        Public Sub New(ByVal key As String, ByVal value As String, ByVal name As String, ByVal group As String, ByVal unit As String, ByVal typeName As String)
            Me.Key = key
            Me.Value = value
            Me.Name = name
            Me.Group = group
            Me.Unit = unit
            Me.TypeName = typeName
        End Sub

    End Class

End Namespace
