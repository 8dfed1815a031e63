' Part of the plain stand-in of the host program's API (Autodesk Revit): external services
' (Autodesk.Revit.DB.ExternalService). One service exists, the external resource service; add-ins add
' and remove their servers, and the keynote table finds a resource's server here by its id.
Namespace Autodesk.Revit.DB.ExternalService

    Public Class ExternalServiceId
        Friend ReadOnly Guid As Guid
        Friend Sub New(guid As Guid)
            Me.Guid = guid
        End Sub

        Public Shared Operator =(a As ExternalServiceId, b As ExternalServiceId) As Boolean
            Return Object.Equals(If(a Is Nothing, Nothing, CObj(a.Guid)), If(b Is Nothing, Nothing, CObj(b.Guid)))
        End Operator

        Public Shared Operator <>(a As ExternalServiceId, b As ExternalServiceId) As Boolean
            Return Not a = b
        End Operator
    End Class

    Public Class ExternalServices
        Public Class BuiltInExternalServices
            Public Shared ReadOnly Property ExternalResourceService As New ExternalServiceId(New Guid("2b4ab4b2-8e0c-47e7-9ea1-3b3e3c0e1a21"))
        End Class
    End Class

    ''' <summary>A server of an external service.</summary>
    Public Interface IExternalServer
        Function GetServerId() As Guid
        Function GetServiceId() As ExternalServiceId
        Function GetName() As String
        Function GetDescription() As String
        Function GetVendorId() As String
        Function GetInformationLink() As String
    End Interface

    Public Class ExternalService
        Private ReadOnly mServers As New Dictionary(Of Guid, IExternalServer)

        Friend ReadOnly ServiceId As ExternalServiceId

        Friend Sub New(id As ExternalServiceId)
            ServiceId = id
        End Sub

        ''' <summary>Adds the server (replacing one with the same id).</summary>
        Public Sub AddServer(server As IExternalServer)
            mServers(server.GetServerId()) = server
        End Sub

        Public Sub RemoveServer(serverId As Guid)
            mServers.Remove(serverId)
        End Sub

        ''' <summary>The server with this id, or Nothing.</summary>
        Public Function GetServer(serverId As Guid) As IExternalServer
            Dim s As IExternalServer = Nothing
            mServers.TryGetValue(serverId, s)
            Return s
        End Function
    End Class

    Public Class ExternalServiceRegistry
        Private Shared ReadOnly mResourceService As New ExternalService(ExternalServices.BuiltInExternalServices.ExternalResourceService)

        Private Sub New()
        End Sub

        ''' <summary>The service with this id (only the external resource service exists), or Nothing.</summary>
        Public Shared Function GetService(serviceId As ExternalServiceId) As ExternalService
            If serviceId = mResourceService.ServiceId Then Return mResourceService
            Return Nothing
        End Function
    End Class

End Namespace
