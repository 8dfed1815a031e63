' Part of the plain stand-in of the host program's API (Autodesk Revit): Autodesk.Revit.UI ribbon panels and push
' buttons. Nothing is drawn; each button remembers its data (name, text, assembly, class name, images, tooltip) so a
' host can run a button's command by the class name it names.
Namespace Autodesk.Revit.UI

    Public Class RibbonPanel
        Private ReadOnly items As New List(Of RibbonItem)

        Friend Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String

        Public Function AddItem(itemData As RibbonItemData) As RibbonItem
            Dim item As New PushButton(CType(itemData, PushButtonData))
            items.Add(item)
            Return item
        End Function

        Public Function GetItems() As IList(Of RibbonItem)
            Return New List(Of RibbonItem)(items)
        End Function
    End Class

    Public MustInherit Class RibbonItemData
        Protected Sub New(name As String)
            Me.Name = name
        End Sub
        Public ReadOnly Property Name As String
    End Class

    Public Class PushButtonData
        Inherits RibbonItemData

        Public Sub New(name As String, text As String, assemblyName As String, className As String)
            MyBase.New(name)
            Me.Text = text
            Me.AssemblyName = assemblyName
            Me.ClassName = className
        End Sub

        Public Property Text As String
        Public Property AssemblyName As String
        Public Property ClassName As String
    End Class

    Public MustInherit Class RibbonItem
        Protected Sub New(name As String)
            Me.Name = name
        End Sub
        Public ReadOnly Property Name As String
    End Class

    Public Class PushButton
        Inherits RibbonItem
        ' Held as Object: a WPF-typed field would keep the class from loading where WPF is absent.
        Private _image As Object
        Private _largeImage As Object

        Friend Sub New(data As PushButtonData)
            MyBase.New(data.Name)
            Text = data.Text
            AssemblyName = data.AssemblyName
            ClassName = data.ClassName
        End Sub

        Public ReadOnly Property Text As String
        Public ReadOnly Property AssemblyName As String
        Public ReadOnly Property ClassName As String
        Public Property ToolTip As String

        Public Property Image As System.Windows.Media.ImageSource
            Get
                Return _image
            End Get
            Set(value As System.Windows.Media.ImageSource)
                _image = value
            End Set
        End Property

        Public Property LargeImage As System.Windows.Media.ImageSource
            Get
                Return _largeImage
            End Get
            Set(value As System.Windows.Media.ImageSource)
                _largeImage = value
            End Set
        End Property
    End Class

End Namespace
