' Result and parameter types of the IRMSCard contract (IRMSCard.vb); no caller reads a member of them.
<System.Runtime.Serialization.DataContract()> Public Class CardIssueResponse
End Class
<System.Runtime.Serialization.DataContract()> Public Class CardRedeemResponse
End Class
<System.Runtime.Serialization.DataContract()> Public Class CardInfoResponse
End Class
<System.Runtime.Serialization.DataContract()> Public Class EMailSetup
End Class
