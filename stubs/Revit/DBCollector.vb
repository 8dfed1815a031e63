' Part of the plain stand-in of the host program's API (Autodesk Revit): FilteredElementCollector and
' the element filters (Autodesk.Revit.DB). Like the host's, the filtering calls narrow the collector
' itself and return it.
Namespace Autodesk.Revit.DB

    Public MustInherit Class ElementFilter
        Public MustOverride Function PassesFilter(element As Element) As Boolean
    End Class

    Public Class ElementCategoryFilter
        Inherits ElementFilter
        Private ReadOnly mCategory As Integer

        Public Sub New(category As BuiltInCategory)
            mCategory = CInt(category)
        End Sub

        Public Overrides Function PassesFilter(element As Element) As Boolean
            Return element.Category IsNot Nothing AndAlso element.Category.Id.IntegerValue = mCategory
        End Function
    End Class

    ''' <summary>Passes element types; inverted, passes everything else.</summary>
    Public Class ElementIsElementTypeFilter
        Inherits ElementFilter
        Private ReadOnly mInverted As Boolean

        Public Sub New()
            Me.New(False)
        End Sub

        Public Sub New(inverted As Boolean)
            mInverted = inverted
        End Sub

        Public Overrides Function PassesFilter(element As Element) As Boolean
            Return element.IsElementType <> mInverted
        End Function
    End Class

    Public Class LogicalOrFilter
        Inherits ElementFilter
        Private ReadOnly mA, mB As ElementFilter

        Public Sub New(filter1 As ElementFilter, filter2 As ElementFilter)
            mA = filter1
            mB = filter2
        End Sub

        Public Overrides Function PassesFilter(element As Element) As Boolean
            Return mA.PassesFilter(element) OrElse mB.PassesFilter(element)
        End Function
    End Class

    Public Class FilteredElementCollector
        Implements IEnumerable(Of Element)
        Private mElements As List(Of Element)

        ''' <summary>
        ''' This stub can be iterated or asked for ids with no filter applied, unlike Revit, which
        ''' throws an InvalidOperationException when a collector with no filter is iterated or has
        ''' its elements extracted. The stub also puts the elements in ascending id order.
        ''' </summary>
        Public Sub New(document As Document)
            mElements = document.Elements.OrderBy(Function(e) e.Id.IntegerValue).ToList
        End Sub

        Public Function OfClass(type As Type) As FilteredElementCollector
            mElements = mElements.Where(Function(e) type.IsInstanceOfType(e)).ToList
            Return Me
        End Function

        Public Function WherePasses(filter As ElementFilter) As FilteredElementCollector
            mElements = mElements.Where(Function(e) filter.PassesFilter(e)).ToList
            Return Me
        End Function

        Public Function WhereElementIsElementType() As FilteredElementCollector
            Return WherePasses(New ElementIsElementTypeFilter())
        End Function

        ''' <summary>Adds the other collector's elements that this one lacks.</summary>
        Public Function UnionWith(other As FilteredElementCollector) As FilteredElementCollector
            mElements = mElements.Union(other.mElements).ToList
            Return Me
        End Function

        Public Function ToElementIds() As ICollection(Of ElementId)
            Return mElements.Select(Function(e) e.Id).ToList
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Element) Implements IEnumerable(Of Element).GetEnumerator
            Return mElements.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mElements.GetEnumerator()
        End Function
    End Class

End Namespace
