Namespace TORTERIOLayers

    ''' <summary>
    ''' A drawing layer. A new layer is visible (not frozen), printable, black, 1 wide and opaque.
    ''' </summary>
    <Serializable()>
    Public Class TORTERIOLayer

        Public Property Name As String
        Public Property Color As Color = Color.Black
        Public Property Alpha As Byte = 255
        Public Property LineWidth As Single = 1
        Public Property Frozen As Boolean
        Public Property Locked As Boolean
        Public Property PrintAble As Boolean = True
        ''' <summary>Lower orders are drawn first and hit first.</summary>
        Public Property DrawOrder As Integer
        ''' <summary>The trade (Gewerk) of the layer; 0 belongs to every trade.</summary>
        Public Property Attribut1 As Integer
        Public Property ParentLayer As TORTERIOLayer
        Public Property InheritFromParent As Boolean
        Public Property SystemLayer As Boolean

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

    End Class

End Namespace
