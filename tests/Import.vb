Imports System.Reflection

''' <summary>
''' Runs one message through the service's own XMLtoObj and DBImport, as OnFileEvent and
''' ReadfromMQ do.
''' </summary>
Public Module Import
    Private ReadOnly Service As New Global.LORBEVIO.LORBEVIO()

    Sub New()
        Dim stopper As New ErrorStopper()
        stopper.init(5, 60)
        GetType(Global.LORBEVIO.LORBEVIO).GetField("myStopper", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Service, stopper)
    End Sub

    ''' <summary>True when the message parsed and imported, as the service decides .xml or .err.</summary>
    Public Function Message(ByVal xml As String) As Boolean
        Return CallPrivate("XMLtoObj", xml) AndAlso CallPrivate("DBImport")
    End Function

    Private Function CallPrivate(ByVal name As String, ParamArray args As Object()) As Boolean
        Return CBool(GetType(Global.LORBEVIO.LORBEVIO).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Service, args))
    End Function

    Public Function Header(ByVal content As String) As String
        Return "<result><resultName>LORBEVIO</resultName><resultHeader><mandant>1</mandant><userId>test</userId><sprache>de</sprache></resultHeader>" &
               "<resultContent>" & content & "</resultContent></result>"
    End Function

    Public Function PartnerNat(ByVal partnerNummer As String, Optional ByVal extra As String = "", Optional ByVal status As String = "AKTIV") As String
        Return Header("<partnerNat><status>" & status & "</status><partnerNummer>" & partnerNummer & "</partnerNummer><name>Müller</name><vorname>Hans</vorname>" &
                      "<geburtsDatum>19850317</geburtsDatum><nationalitaet>CH</nationalitaet><domizilCode>DE</domizilCode><sex>M</sex>" &
                      "<versandInstruktion>STANDARD</versandInstruktion><partnerAbwicklungsformCode>N</partnerAbwicklungsformCode>" & extra & "</partnerNat>")
    End Function
End Module
