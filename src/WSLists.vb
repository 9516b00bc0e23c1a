Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml

Namespace WSLists

    ' ----------------------------------------------
    ' Client proxy of the SharePoint Lists web service (_vti_bin/lists.asmx),
    ' with the calls this program makes.
    ' ----------------------------------------------
    <System.ComponentModel.DesignerCategoryAttribute("code"), _
     WebServiceBindingAttribute(Name:="ListsSoap", [Namespace]:="http://schemas.microsoft.com/sharepoint/soap/")> _
    Partial Public Class Lists
        Inherits SoapHttpClientProtocol

        ''' <summary>
        ''' Points the proxy at the address stored in application settings; a caller may overwrite
        ''' Url afterwards to target another site's lists.asmx before invoking any method.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.Url = My.Settings.SPCollector_WSLists_Lists
        End Sub

        ''' <summary>
        ''' The wrapped literal style sends each argument as an element named after its parameter,
        ''' the node arguments are embedded as they are, and rowLimit goes over the wire as text.
        ''' </summary>
        <SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/GetListItems", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
        Public Function GetListItems(ByVal listName As String, ByVal viewName As String, ByVal query As XmlNode, ByVal viewFields As XmlNode, ByVal rowLimit As String, ByVal queryOptions As XmlNode, ByVal webID As String) As XmlNode
            ' Invoke matches this name to the method's SOAP attributes and serializes the array by
            ' position, so the order here must follow the parameter list; results(0) holds the
            ' returned element.
            Dim results() As Object = Me.Invoke("GetListItems", New Object() {listName, viewName, query, viewFields, rowLimit, queryOptions, webID})
            Return CType(results(0), XmlNode)
        End Function

        <SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/GetListAndView", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
        Public Function GetListAndView(ByVal listName As String, ByVal viewName As String) As XmlNode
            ' Same pattern as GetListItems: two strings in, the first result element cast back to
            ' XmlNode.
            Dim results() As Object = Me.Invoke("GetListAndView", New Object() {listName, viewName})
            Return CType(results(0), XmlNode)
        End Function

        <SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/UpdateListItems", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
        Public Function UpdateListItems(ByVal listName As String, ByVal updates As XmlNode) As XmlNode
            ' The updates node is sent as given, and the service's reply comes back as the first
            ' result.
            Dim results() As Object = Me.Invoke("UpdateListItems", New Object() {listName, updates})
            Return CType(results(0), XmlNode)
        End Function

    End Class

End Namespace
