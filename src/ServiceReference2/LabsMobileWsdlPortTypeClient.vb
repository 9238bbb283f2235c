' Wraps a SOAP port contract in a ClientBase client whose methods forward their arguments through
' the channel and return the reply as a plain String. Every operation takes a user name and
' password as arguments. Message content travels as an XML string in xmldata, so building that XML
' and parsing each returned String are left to the caller. Each operation comes in a blocking form
' and in an Async form that returns a Task of String over the same channel.
Namespace ServiceReference2
    
    ''' <summary>
    ''' The contract is referenced through the LanleVio root namespace. Each method below implements
    ''' one member of that interface, so the two must stay in step.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class LabsMobileWsdlPortTypeClient
        Inherits System.ServiceModel.ClientBase(Of LanleVio.ServiceReference2.LabsMobileWsdlPortType)
        Implements LanleVio.ServiceReference2.LabsMobileWsdlPortType
        
        ''' <summary>
        ''' Needs exactly one configured endpoint for this contract, or construction fails.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' SendSMS takes a client argument ahead of the credentials, while Send takes only
        ''' credentials and xmldata. They are distinct operations, not overloads of one.
        ''' </summary>
        Public Function SendSMS(ByVal client As String, ByVal username As String, ByVal password As String, ByVal xmldata As String) As String Implements LanleVio.ServiceReference2.LabsMobileWsdlPortType.SendSMS
            Return MyBase.Channel.SendSMS(client, username, password, xmldata)
        End Function
        
        Public Function SendSMSAsync(ByVal client As String, ByVal username As String, ByVal password As String, ByVal xmldata As String) As System.Threading.Tasks.Task(Of String) Implements LanleVio.ServiceReference2.LabsMobileWsdlPortType.SendSMSAsync
            Return MyBase.Channel.SendSMSAsync(client, username, password, xmldata)
        End Function
        
        Public Function Send(ByVal username As String, ByVal password As String, ByVal xmldata As String) As String Implements LanleVio.ServiceReference2.LabsMobileWsdlPortType.Send
            Return MyBase.Channel.Send(username, password, xmldata)
        End Function
        
        Public Function SendAsync(ByVal username As String, ByVal password As String, ByVal xmldata As String) As System.Threading.Tasks.Task(Of String) Implements LanleVio.ServiceReference2.LabsMobileWsdlPortType.SendAsync
            Return MyBase.Channel.SendAsync(username, password, xmldata)
        End Function
        
        ''' <summary>
        ''' Sends only the credentials and hands back the reply text unparsed.
        ''' </summary>
        Public Function GetCredit(ByVal username As String, ByVal password As String) As String Implements LanleVio.ServiceReference2.LabsMobileWsdlPortType.GetCredit
            Return MyBase.Channel.GetCredit(username, password)
        End Function
        
        Public Function GetCreditAsync(ByVal username As String, ByVal password As String) As System.Threading.Tasks.Task(Of String) Implements LanleVio.ServiceReference2.LabsMobileWsdlPortType.GetCreditAsync
            Return MyBase.Channel.GetCreditAsync(username, password)
        End Function
        
        ''' <summary>
        ''' countries and format pass through exactly as given, so any list or value syntax inside
        ''' them is up to the caller.
        ''' </summary>
        Public Function GetPrices(ByVal username As String, ByVal password As String, ByVal countries As String, ByVal format As String) As String Implements LanleVio.ServiceReference2.LabsMobileWsdlPortType.GetPrices
            Return MyBase.Channel.GetPrices(username, password, countries, format)
        End Function
        
        Public Function GetPricesAsync(ByVal username As String, ByVal password As String, ByVal countries As String, ByVal format As String) As System.Threading.Tasks.Task(Of String) Implements LanleVio.ServiceReference2.LabsMobileWsdlPortType.GetPricesAsync
            Return MyBase.Channel.GetPricesAsync(username, password, countries, format)
        End Function
        
        ''' <summary>
        ''' GetAck and ModScheduled both identify their target with a subid string; ModScheduled
        ''' also takes a cmd string passed through as is.
        ''' </summary>
        Public Function GetAck(ByVal username As String, ByVal password As String, ByVal subid As String, ByVal msisdn As String) As String Implements LanleVio.ServiceReference2.LabsMobileWsdlPortType.GetAck
            Return MyBase.Channel.GetAck(username, password, subid, msisdn)
        End Function
        
        Public Function GetAckAsync(ByVal username As String, ByVal password As String, ByVal subid As String, ByVal msisdn As String) As System.Threading.Tasks.Task(Of String) Implements LanleVio.ServiceReference2.LabsMobileWsdlPortType.GetAckAsync
            Return MyBase.Channel.GetAckAsync(username, password, subid, msisdn)
        End Function
        
        Public Function ModScheduled(ByVal username As String, ByVal password As String, ByVal cmd As String, ByVal subid As String) As String Implements LanleVio.ServiceReference2.LabsMobileWsdlPortType.ModScheduled
            Return MyBase.Channel.ModScheduled(username, password, cmd, subid)
        End Function
        
        Public Function ModScheduledAsync(ByVal username As String, ByVal password As String, ByVal cmd As String, ByVal subid As String) As System.Threading.Tasks.Task(Of String) Implements LanleVio.ServiceReference2.LabsMobileWsdlPortType.ModScheduledAsync
            Return MyBase.Channel.ModScheduledAsync(username, password, cmd, subid)
        End Function
    End Class
End Namespace
