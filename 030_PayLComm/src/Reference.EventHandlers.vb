Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
Friend Delegate Sub GetInquiryCompletedEventHandler(ByVal sender As Object, ByVal e As GetInquiryCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
Friend Delegate Sub RunCTaskCompletedEventHandler(ByVal sender As Object, ByVal e As RunCTaskCompletedEventArgs)
