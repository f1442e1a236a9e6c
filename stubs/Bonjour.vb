' Stand-in for Bonjour, the service discovery daemon, which can't be had here. Register sends
' nothing on the network: it keeps the name, type and port it was given, writes them to the
' console and reports the registration through the event manager it was handed.
Namespace Bonjour

    Public Enum DNSSDFlags
        kDNSSDFlagsNone = 0
    End Enum

    Public Enum DNSSDRRType
        kDNSSDType_TXT = 16
    End Enum

    Public Enum DNSSDRRClass
        kDNSSDClass_IN = 1
    End Enum

    Public Enum DNSSDError
        kDNSSDError_NoError = 0
    End Enum

    ''' <summary>
    ''' Empty in this stub, unlike the Bonjour SDK's TXTRecord, which holds the key-value pairs
    ''' published in the service's TXT record.
    ''' </summary>
    Public Class TXTRecord
    End Class

    Public Interface DNSSDService
        Function Register(ByVal flags As DNSSDFlags, ByVal ifIndex As UInteger, ByVal name As String, ByVal regtype As String, ByVal domain As String, ByVal host As String, ByVal port As UShort, ByVal record As TXTRecord, ByVal eventManager As DNSSDEventManager) As DNSSDService
    End Interface

    Public Class DNSSDServiceClass
        Implements DNSSDService

        ''' <summary>Every registration made in this process, the newest last.</summary>
        Public Shared ReadOnly Registered As New List(Of DNSSDServiceClass)

        Public Name As String
        Public RegType As String
        Public Port As UShort

        ''' <summary>
        ''' This stub ignores the flags, interface index, domain, host and TXT record, which Bonjour
        ''' passes on with the registration.
        ''' </summary>
        Public Function Register(ByVal flags As DNSSDFlags, ByVal ifIndex As UInteger, ByVal name As String, ByVal regtype As String, ByVal domain As String, ByVal host As String, ByVal port As UShort, ByVal record As TXTRecord, ByVal eventManager As DNSSDEventManager) As DNSSDService Implements DNSSDService.Register
            Dim registrar As New DNSSDServiceClass With {.Name = name, .RegType = regtype, .Port = port}
            SyncLock Registered
                Registered.Add(registrar)
            End SyncLock
            Console.WriteLine("Bonjour stand-in: registered " & name & " as " & regtype & " on port " & port)
            ' The stub raises ServiceRegistered at once, before Register returns, and always names
            ' the domain local.; Bonjour raises it later, when the daemon answers, with the domain
            ' actually used.
            CType(eventManager, DNSSDEventManagerClass).RaiseServiceRegistered(registrar, flags, name, regtype, "local.")
            Return registrar
        End Function
    End Class

    Public Interface DNSSDEventManager
        Event ServiceRegistered(ByVal registrar As DNSSDService, ByVal flags As DNSSDFlags, ByVal name As String, ByVal regType As String, ByVal domain As String)
        Event ServiceFound(ByVal browser As DNSSDService, ByVal flags As DNSSDFlags, ByVal ifIndex As UInteger, ByVal serviceName As String, ByVal regtype As String, ByVal domain As String)
        Event ServiceLost(ByVal browser As DNSSDService, ByVal flags As DNSSDFlags, ByVal ifIndex As UInteger, ByVal serviceName As String, ByVal regtype As String, ByVal domain As String)
        Event ServiceResolved(ByVal resolver As DNSSDService, ByVal flags As DNSSDFlags, ByVal ifIndex As UInteger, ByVal fullname As String, ByVal hostname As String, ByVal port As UShort, ByVal record As TXTRecord)
        Event QueryAnswered(ByVal resolver As DNSSDService, ByVal flags As DNSSDFlags, ByVal ifIndex As UInteger, ByVal fullName As String, ByVal rrtype As DNSSDRRType, ByVal rrclass As DNSSDRRClass, ByVal rdata As Object, ByVal ttl As UInteger)
        Event OperationFailed(ByVal registrar As DNSSDService, ByVal errorCode As DNSSDError)
    End Interface

    Public Class DNSSDEventManagerClass
        Implements DNSSDEventManager

        ''' <summary>Whether the daemon counts as installed. A test sets it False to see how the
        ''' program starts without Bonjour.</summary>
        Public Shared Installed As Boolean = True

        Public Event ServiceRegistered(ByVal registrar As DNSSDService, ByVal flags As DNSSDFlags, ByVal name As String, ByVal regType As String, ByVal domain As String) Implements DNSSDEventManager.ServiceRegistered
        Public Event ServiceFound(ByVal browser As DNSSDService, ByVal flags As DNSSDFlags, ByVal ifIndex As UInteger, ByVal serviceName As String, ByVal regtype As String, ByVal domain As String) Implements DNSSDEventManager.ServiceFound
        Public Event ServiceLost(ByVal browser As DNSSDService, ByVal flags As DNSSDFlags, ByVal ifIndex As UInteger, ByVal serviceName As String, ByVal regtype As String, ByVal domain As String) Implements DNSSDEventManager.ServiceLost
        Public Event ServiceResolved(ByVal resolver As DNSSDService, ByVal flags As DNSSDFlags, ByVal ifIndex As UInteger, ByVal fullname As String, ByVal hostname As String, ByVal port As UShort, ByVal record As TXTRecord) Implements DNSSDEventManager.ServiceResolved
        Public Event QueryAnswered(ByVal resolver As DNSSDService, ByVal flags As DNSSDFlags, ByVal ifIndex As UInteger, ByVal fullName As String, ByVal rrtype As DNSSDRRType, ByVal rrclass As DNSSDRRClass, ByVal rdata As Object, ByVal ttl As UInteger) Implements DNSSDEventManager.QueryAnswered
        Public Event OperationFailed(ByVal registrar As DNSSDService, ByVal errorCode As DNSSDError) Implements DNSSDEventManager.OperationFailed

        Public Sub New()
            If Not Installed Then
                Throw New Runtime.InteropServices.COMException("The Bonjour service is not installed.")
            End If
        End Sub

        Friend Sub RaiseServiceRegistered(ByVal registrar As DNSSDService, ByVal flags As DNSSDFlags, ByVal name As String, ByVal regType As String, ByVal domain As String)
            RaiseEvent ServiceRegistered(registrar, flags, name, regType, domain)
        End Sub
    End Class

End Namespace
