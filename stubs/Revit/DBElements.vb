' Part of the plain stand-in of the host program's API (Autodesk Revit): elements, ids, categories
' and parameters (Autodesk.Revit.DB). Elements live in a Document; a host program or a test builds
' them with their constructors and AddParameter, then Document.AddElement.
Namespace Autodesk.Revit.DB

    ''' <summary>
    ''' Built-in parameters, by the host's numbers; -1140423 (keynote source, "User") has no name here
    ''' and is used by number only.
    ''' </summary>
    Public Enum BuiltInParameter As Integer
        KEY_VALUE = -1140418
        KEYNOTE_NUMBER = -1140419
        ALL_MODEL_KEYNOTE = -1140420
        KEYNOTE_PARAM = -1140421
        REFERENCE_KEYNOTE = -1140422
    End Enum

    Public Enum BuiltInCategory As Integer
        INVALID = -1
        OST_Materials = -2000700
        OST_KeynoteTags = -2005029
    End Enum

    Public Class ElementId
        Public ReadOnly Property IntegerValue As Integer

        Public Sub New(value As Integer)
            IntegerValue = value
        End Sub

        Public Sub New(bip As BuiltInParameter)
            IntegerValue = CInt(bip)
        End Sub

        Public Overrides Function ToString() As String
            Return IntegerValue.ToString
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim o As ElementId = TryCast(obj, ElementId)
            Return o IsNot Nothing AndAlso o.IntegerValue = IntegerValue
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return IntegerValue
        End Function

        Public Shared Operator =(a As ElementId, b As ElementId) As Boolean
            Return Object.Equals(a, b)
        End Operator

        Public Shared Operator <>(a As ElementId, b As ElementId) As Boolean
            Return Not Object.Equals(a, b)
        End Operator
    End Class

    Public Class Category
        Public ReadOnly Property Id As ElementId
        Public ReadOnly Property Name As String

        Friend Sub New(cat As BuiltInCategory, name As String)
            Id = New ElementId(CInt(cat))
            If name Is Nothing Then
                Select Case cat
                    Case BuiltInCategory.OST_KeynoteTags : name = "Keynote Tags"
                    Case BuiltInCategory.OST_Materials : name = "Materials"
                    Case Else : name = CInt(cat).ToString
                End Select
            End If
            Me.Name = name
        End Sub
    End Class

    ''' <summary>A string parameter of an element. Set needs an open transaction (or an updater's Execute).</summary>
    Public Class Parameter
        Private ReadOnly mElement As Element
        Private mValue As String

        Public ReadOnly Property IsReadOnly As Boolean

        Friend Sub New(owner As Element, value As String, isReadOnly As Boolean)
            mElement = owner
            mValue = value
            Me.IsReadOnly = isReadOnly
        End Sub

        Public Function AsString() As String
            Return mValue
        End Function

        Public Function [Set](value As String) As Boolean
            If IsReadOnly Then Throw New Exceptions.InvalidOperationException("The parameter is read-only.")
            Dim old As String = mValue
            If mElement.Document IsNot Nothing Then mElement.Document.RecordChange(mElement, Sub() mValue = old, False)
            mValue = value
            Return True
        End Function
    End Class

    ''' <summary>Base of every model object.</summary>
    Public Class Element
        Private ReadOnly mParameters As New Dictionary(Of Integer, Parameter)
        Private ReadOnly mEntities As New Dictionary(Of Guid, ExtensibleStorage.Entity)

        Public Property Id As ElementId
            Get
                Return mId
            End Get
            Friend Set(value As ElementId)
                mId = value
            End Set
        End Property
        Private mId As ElementId

        Public ReadOnly Property Name As String
        Public ReadOnly Property Category As Category
        Public Property Document As Document
            Get
                Return mDocument
            End Get
            Friend Set(value As Document)
                mDocument = value
            End Set
        End Property
        Private mDocument As Document

        ''' <summary>Host side: True for element types (what ElementIsElementTypeFilter passes).</summary>
        Public Overridable Property IsElementType As Boolean
        ''' <summary>Host side: the user who has the element checked out in a workshared document ("" for nobody).</summary>
        Public Property Owner As String = ""

        Public Sub New()
            Me.New("")
        End Sub

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        ''' <summary>Host side: an element of a built-in category; categoryName defaults to the category's usual name.</summary>
        Public Sub New(name As String, category As BuiltInCategory, Optional categoryName As String = Nothing)
            Me.Name = name
            If category <> BuiltInCategory.INVALID Then Me.Category = New Category(category, categoryName)
        End Sub

        ''' <summary>Host side: gives the element a parameter (replacing one it had). No transaction needed.</summary>
        Public Function AddParameter(bip As BuiltInParameter, value As String, Optional isReadOnly As Boolean = False) As Global.Autodesk.Revit.DB.Parameter
            Dim p As New Global.Autodesk.Revit.DB.Parameter(Me, value, isReadOnly)
            mParameters(CInt(bip)) = p
            Return p
        End Function

        ''' <summary>The element's parameter, or Nothing when it has none of that kind.</summary>
        Public ReadOnly Property Parameter(bip As BuiltInParameter) As Global.Autodesk.Revit.DB.Parameter
            Get
                Dim p As Global.Autodesk.Revit.DB.Parameter = Nothing
                mParameters.TryGetValue(CInt(bip), p)
                Return p
            End Get
        End Property

        ''' <summary>A copy of the entity stored for the schema; an empty entity (whose Get throws) when none is.</summary>
        Public Function GetEntity(schema As ExtensibleStorage.Schema) As ExtensibleStorage.Entity
            If schema Is Nothing Then Throw New ArgumentNullException("schema")
            Dim e As ExtensibleStorage.Entity = Nothing
            If mEntities.TryGetValue(schema.GUID, e) Then Return e.Copy()
            Return New ExtensibleStorage.Entity()
        End Function

        ''' <summary>Stores a copy of the entity, replacing the schema's earlier one. Needs an open transaction.</summary>
        Public Sub SetEntity(entity As ExtensibleStorage.Entity)
            If entity Is Nothing OrElse entity.Schema Is Nothing Then Throw New ArgumentException("The entity is not valid.", "entity")
            Dim g As Guid = entity.Schema.GUID
            Dim old As ExtensibleStorage.Entity = Nothing
            mEntities.TryGetValue(g, old)
            If Document IsNot Nothing Then
                Document.RecordChange(Me, Sub()
                                              If old Is Nothing Then mEntities.Remove(g) Else mEntities(g) = old
                                          End Sub, False)
            End If
            mEntities(g) = entity.Copy()
        End Sub

        Public Overridable Function GetExternalResourceReference(resourceType As ExternalResourceType) As ExternalResourceReference
            Return Nothing
        End Function

        Public Shared Function GetChangeTypeAny() As ChangeType
            Return New ChangeType(True, True)
        End Function

        Public Shared Function GetChangeTypeElementAddition() As ChangeType
            Return New ChangeType(True, False)
        End Function
    End Class

    Public Class View
        Inherits Element
        Public Sub New(name As String)
            MyBase.New(name)
        End Sub
    End Class

    Public Class ProjectInfo
        Inherits Element
        Public Sub New()
            MyBase.New("Project Information")
        End Sub
    End Class

    ''' <summary>A family type; an element type.</summary>
    Public Class FamilySymbol
        Inherits Element
        Public ReadOnly Property FamilyName As String

        Public Sub New(name As String, familyName As String, Optional category As BuiltInCategory = BuiltInCategory.INVALID, Optional categoryName As String = Nothing)
            MyBase.New(name, category, categoryName)
            Me.FamilyName = familyName
            IsElementType = True
        End Sub
    End Class

    ''' <summary>A tag; by default in the Keynote Tags category.</summary>
    Public Class IndependentTag
        Inherits Element
        Public Sub New(name As String, Optional category As BuiltInCategory = BuiltInCategory.OST_KeynoteTags)
            MyBase.New(name, category)
        End Sub
    End Class

    ''' <summary>A picked element.</summary>
    Public Class Reference
        Public ReadOnly Property ElementId As ElementId
        Public Sub New(e As Element)
            ElementId = e.Id
        End Sub
    End Class

    Public Class XYZ
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Class

    ''' <summary>The elements a command was started with (only passed along).</summary>
    Public Class ElementSet
    End Class

    Public Class Rectangle
        Public ReadOnly Property Left As Integer
        Public ReadOnly Property Top As Integer
        Public ReadOnly Property Right As Integer
        Public ReadOnly Property Bottom As Integer
        Public Sub New(left As Integer, top As Integer, right As Integer, bottom As Integer)
            Me.Left = left : Me.Top = top : Me.Right = right : Me.Bottom = bottom
        End Sub
    End Class

    Public Enum ExternalDBApplicationResult As Integer
        Succeeded = 0
        Failed = 1
    End Enum

End Namespace
