''' <summary>
''' Builds its service channel entirely in code instead of from configuration. The constructor sets
''' up a basic HTTP binding that accepts replies of up to 64 MB and points it at a fixed SOAP
''' address and port. It then keeps the resulting channel factory and, through CreateSvrChannel,
''' creates one channel whose operations time out after ten minutes.
''' </summary>
Public Class clsPaylinqWService

    Friend g_objCFactory As System.ServiceModel.ChannelFactory(Of IPayLinqChannel) = New System.ServiceModel.ChannelFactory(Of IPayLinqChannel)
    Friend objSvrChannel As IPayLinqChannel

    Sub New()

        Dim objEndpointAddress As System.ServiceModel.EndpointAddress = Nothing
        Dim objNetBinding As New System.ServiceModel.BasicHttpBinding()

        objNetBinding.MaxReceivedMessageSize = 67108864 'Max 64MB
        Dim connString As String = "services.vendor.example"
        Dim intPort As Integer = 3333
        Dim objTools As New NetworkTools()
        objEndpointAddress = New System.ServiceModel.EndpointAddress("http://" & connString & ":" & intPort.ToString() & "/Renvolia/PayLinq.svc/Soap")
        g_objCFactory = New System.ServiceModel.ChannelFactory(Of IPayLinqChannel)(objNetBinding, objEndpointAddress)
        CreateSvrChannel()

    End Sub


    Private Sub CreateSvrChannel()
        objSvrChannel = g_objCFactory.CreateChannel()
        objSvrChannel.OperationTimeout = New TimeSpan(0, 0, 600)
    End Sub



End Class
