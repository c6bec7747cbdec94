' Wraps one IFC model element for the viewer, keeping the viewer and an untyped underlying element
' object given at construction. Descriptive data sits in plain properties and a string-keyed
' property dictionary. HID and RKVId read fixed keys from that dictionary, falling back to an
' empty string. SetHid adds the dictionary and entry on demand or overwrites an existing value.
' IsHidden and CadPosition defer to the viewer for this element, and PlacementParent and
' PlacementChildren link elements into a placement tree.
Namespace TORTERIOIfc


    Public Class TORTERIOIfcElement

        Private m_IfcViewer As IIfcViewer
        Private m_IfcXBimElement As Object


        Public Property IfcClass As String

        Public Property GlobalId As String

        Public Property EntityLabel As Integer

        Public Property FriendlyName As String

        Public Property LongName As String

        Public Property IfcProperties As Dictionary(Of String, TORTERIOIfc.PropertyValue)

        Public Property PlacementChildren As List(Of TORTERIOIfcElement)

        Public ReadOnly Property HID As String
            Get
                ' When IfcProperties is Nothing, the ?. yields Nothing, which If treats as False,
                ' so an empty string is returned rather than an exception thrown.
                If Me.IfcProperties?.ContainsKey("ID-Daten_HID") Then Return Me.IfcProperties("ID-Daten_HID").Value
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property RKVId As String
            Get
                If Me.IfcProperties?.ContainsKey("ID-Daten_RKVID") Then Return Me.IfcProperties("ID-Daten_RKVID").Value
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property IsHidden As Boolean
            Get
                Return Me.m_IfcViewer.IsHidden(Me)
            End Get
        End Property

        Public ReadOnly Property IfcXBimElement As Object
            Get
                Return Me.m_IfcXBimElement
            End Get
        End Property

        Public ReadOnly Property CadPosition As TORTERIO.TORTERIOGeometrics.TORTERIOPoint
            Get
                ' Returns Nothing when the element was built without a viewer.
                If Me.m_IfcViewer IsNot Nothing Then Return Me.m_IfcViewer.GetCadPosition(Me)
                Return Nothing
            End Get
        End Property

        Public Property PlacementParent As TORTERIOIfcElement

        Public Sub New(ByVal ifcViewer As IIfcViewer, ByVal ifcXBimElement As Object)
            Me.m_IfcViewer = ifcViewer
            Me.m_IfcXBimElement = ifcXBimElement
        End Sub

        Public Sub SetHid(ByVal hid As String)
            ' Creates the dictionary on first use so a HID can be set on an element that has no
            ' properties yet.
            If Me.IfcProperties Is Nothing Then Me.IfcProperties = New Dictionary(Of String, PropertyValue)
            If Not Me.IfcProperties.ContainsKey("ID-Daten_HID") Then
                ' Uses the same key that HID reads.
                Dim p As New TORTERIOIfc.PropertyValue("ID-Daten_HID", hid, "HID", "ID-Daten", "", GetType(String).Name)
                Me.IfcProperties.Add("ID-Daten_HID", p)
            Else
                Me.IfcProperties("ID-Daten_HID").Value = hid
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return Me.IfcClass & ", " & Me.FriendlyName
        End Function

    End Class


End Namespace
