' SOAP client proxy for a remote quote service that exposes one GetQuote operation. The
' constructor sets a default endpoint, which callers may replace through Url before calling.
' GetQuote calls synchronously, while BeginGetQuote and EndGetQuote split the same call, so
' EndGetQuote must receive the IAsyncResult that BeginGetQuote returned. Both paths return the
' first result element as a string array.
Option Strict On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace com.drarorio.www

    ''' <summary>
    ''' The binding name and namespace must match the service's description, otherwise the SOAP
    ''' action and element names will not line up.
    ''' </summary>
    <System.Web.Services.WebServiceBindingAttribute(Name:="YahooQuoteWebServiceSoap", [Namespace]:="outthebox.web.services")> _
    <System.Diagnostics.DebuggerStepThroughAttribute(), _
        System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class YahooQuoteWebService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        Public Sub New()
            MyBase.New()
            Me.Url = "http://www.drarorio.com/elriliostocksearch.asmx"
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("outthebox.web.services/GetQuote", RequestNamespace:="outthebox.web.services", ResponseNamespace:="outthebox.web.services", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function GetQuote(ByVal symbol As String) As String()
            ' Invoke returns the response parts in order; the single return value sits at index 0,
            ' and Option Strict requires the explicit cast.
            Dim results() As Object = Me.Invoke("GetQuote", New Object() {symbol})
            Return CType(results(0), String())
        End Function

        Public Function BeginGetQuote(ByVal symbol As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetQuote", New Object() {symbol}, callback, asyncState)
        End Function

        Public Function EndGetQuote(ByVal asyncResult As System.IAsyncResult) As String()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), String())
        End Function
    End Class

End Namespace
