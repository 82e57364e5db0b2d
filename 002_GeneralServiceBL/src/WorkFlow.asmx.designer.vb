Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")>  _
Public Delegate Sub chkAuthenticatedADUserCompletedEventHandler(ByVal sender As Object, ByVal e As chkAuthenticatedADUserCompletedEventArgs)
