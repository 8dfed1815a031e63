' Part of the plain stand-in of the host program's API (Autodesk Revit): extensible storage
' (Autodesk.Revit.DB.ExtensibleStorage). Schemas live for the session; an element keeps one entity
' (a set of field values) per schema.
Namespace Autodesk.Revit.DB.ExtensibleStorage

    ''' <summary>
    ''' Only Public is defined here, while Revit also offers the Vendor and Application access
    ''' levels.
    ''' </summary>
    Public Enum AccessLevel As Integer
        [Public] = 1
    End Enum

    Public Class SchemaBuilder
        Private ReadOnly mGuid As Guid
        Private mName As String = ""
        Private ReadOnly mFields As New List(Of FieldBuilder)

        Public Sub New(guid As Guid)
            mGuid = guid
        End Sub

        ''' <summary>
        ''' The stub ignores both access levels, unlike Revit, which stores them with the schema and
        ''' enforces them when entities are read or written.
        ''' </summary>
        Public Function SetReadAccessLevel(level As AccessLevel) As SchemaBuilder
            Return Me
        End Function

        Public Function SetWriteAccessLevel(level As AccessLevel) As SchemaBuilder
            Return Me
        End Function

        ''' <summary>
        ''' The stub discards the vendor id, unlike Revit, which keeps it on the schema.
        ''' </summary>
        Public Function SetVendorId(vendorId As String) As SchemaBuilder
            Return Me
        End Function

        Public Function SetSchemaName(name As String) As SchemaBuilder
            mName = name
            Return Me
        End Function

        Public Function AddSimpleField(fieldName As String, fieldType As Type) As FieldBuilder
            Dim f As New FieldBuilder(fieldName, fieldType)
            mFields.Add(f)
            Return f
        End Function

        ''' <summary>Registers the schema; a schema with this GUID that already exists is returned as it is.</summary>
        Public Function Finish() As Schema
            SyncLock Schema.All
                Dim s As Schema = Schema.Lookup(mGuid)
                If s IsNot Nothing Then Return s
                s = New Schema(mGuid, mName)
                For Each f As FieldBuilder In mFields
                    s.Fields.Add(New Field(s, f.Name, f.FieldType))
                Next
                Schema.All(mGuid) = s
                Return s
            End SyncLock
        End Function
    End Class

    Public Class FieldBuilder
        Friend ReadOnly Name As String
        Friend ReadOnly FieldType As Type

        Friend Sub New(name As String, fieldType As Type)
            Me.Name = name
            Me.FieldType = fieldType
        End Sub

        Public Function SetDocumentation(documentation As String) As FieldBuilder
            Return Me
        End Function
    End Class

    Public Class Schema
        Friend Shared ReadOnly All As New Dictionary(Of Guid, Schema)
        Friend ReadOnly Fields As New List(Of Field)

        Public ReadOnly Property GUID As Guid
        Public ReadOnly Property SchemaName As String

        Friend Sub New(guid As Guid, name As String)
            Me.GUID = guid
            SchemaName = name
        End Sub

        ''' <summary>The schema with this GUID, or Nothing until one was built.</summary>
        Public Shared Function Lookup(guid As Guid) As Schema
            Dim s As Schema = Nothing
            All.TryGetValue(guid, s)
            Return s
        End Function

        ''' <summary>The field of this name, or Nothing.</summary>
        Public Function GetField(fieldName As String) As Field
            Return Fields.FirstOrDefault(Function(f) f.FieldName = fieldName)
        End Function
    End Class

    Public Class Field
        Friend ReadOnly Schema As Schema
        Public ReadOnly Property FieldName As String
        Friend ReadOnly ValueType As Type

        Friend Sub New(schema As Schema, name As String, valueType As Type)
            Me.Schema = schema
            FieldName = name
            Me.ValueType = valueType
        End Sub
    End Class

    ''' <summary>Field values of one schema. An Entity made with New() (what GetEntity gives when nothing is stored) is not valid.</summary>
    Public Class Entity
        Friend ReadOnly Schema As Schema
        Private ReadOnly mValues As New Dictionary(Of String, Object)

        Friend Sub New()
        End Sub

        Public Sub New(schema As Schema)
            If schema Is Nothing Then Throw New ArgumentNullException("schema")
            Me.Schema = schema
        End Sub

        Private Sub Check(field As Field)
            If Schema Is Nothing Then Throw New Exceptions.InvalidOperationException("The entity is not valid.")
            If field Is Nothing Then Throw New ArgumentNullException("field")
            If field.Schema IsNot Schema Then Throw New ArgumentException("The field does not belong to the entity's schema.", "field")
        End Sub

        ''' <summary>
        ''' The stub stores any value without comparing its type with the field's declared type,
        ''' unlike Revit, which throws when they do not match.
        ''' </summary>
        Public Sub [Set](Of FieldType)(field As Field, value As FieldType)
            Check(field)
            mValues(field.FieldName) = value
        End Sub

        Public Function [Get](Of FieldType)(field As Field) As FieldType
            Check(field)
            Dim v As Object = Nothing
            If mValues.TryGetValue(field.FieldName, v) Then Return CType(v, FieldType)
            If GetType(FieldType) Is GetType(String) Then Return CType(CObj(""), FieldType)
            Return Nothing
        End Function

        Friend Function Copy() As Entity
            Dim e As New Entity(Schema)
            For Each kv In mValues
                e.mValues(kv.Key) = kv.Value
            Next
            Return e
        End Function
    End Class

End Namespace
