Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIOGraphObjects

    ''' <summary>
    ''' A text of a group instance whose value comes from the attached data, found by AcadTag. Its
    ''' X and Y are an offset from the instance's insertion point.
    ''' </summary>
    <Serializable()>
    Public Class ISHGAttribute
        Inherits ISHGSingleText

        Private pAcadTag As String
        Private pInvisible As Boolean
        ''' <summary>Not saved: the instance sets itself again after loading.</summary>
        <NonSerialized()> Private pParent As ISHGBase
        Private pParentElementName As String

        Public Sub New(ByVal Name As String, ByVal Point As TORTERIOPoint, ByVal Text As String)
            MyBase.New(Name, "ATTRIB", Point, Text)
            pTextType = TextTypes.Attribute
        End Sub

        Public Property AcadTag() As String
            Get
                Return pAcadTag
            End Get
            Set(ByVal value As String)
                pAcadTag = value
            End Set
        End Property

        ''' <summary>Hidden attributes are neither drawn nor given a grip.</summary>
        Public Property Invisible() As Boolean
            Get
                Return pInvisible
            End Get
            Set(ByVal value As Boolean)
                pInvisible = value
            End Set
        End Property

        ''' <summary>The group instance the attribute belongs to.</summary>
        Public Property Parent() As ISHGBase
            Get
                Return pParent
            End Get
            Set(ByVal value As ISHGBase)
                pParent = value
                SetAEInfo()
            End Set
        End Property

        Public Property ParentElementName() As String
            Get
                Return pParentElementName
            End Get
            Set(ByVal value As String)
                pParentElementName = value
                SetAEInfo()
            End Set
        End Property

        Public Overrides ReadOnly Property GraphObjectType() As GraphObjectType
            Get
                Return GraphObjectType.Attribute
            End Get
        End Property

        ''' <summary>
        ''' An attribute that stands in the document itself is copied into it under a new name, as
        ''' every other kind. A block's attribute gives a copy for another group instance, which is
        ''' not added to the document.
        ''' </summary>
        Public Overrides Function Copy() As Object
            If Document IsNot Nothing AndAlso Document.GraphObjects(Name) Is Me Then Return MyBase.Copy()
            Return CloneObject()
        End Function

    End Class

End Namespace
