' Stand-in for the DotNetNuke portal framework (a host program no registry serves): error reporting
' and the resource strings of .resx files.
Imports System.Xml

Namespace DotNetNuke.Services.Exceptions

    Public Module Exceptions

        ' Shows the error in place of the control; the abort that Response.Redirect raises is not an error.
        Public Sub ProcessModuleLoadException(ByVal ctrl As Control, ByVal exc As Exception)
            If TypeOf exc Is Threading.ThreadAbortException Then Return
            LogException(exc)
            ctrl.Controls.Clear()
            ctrl.Controls.Add(New LiteralControl("<div class=""NormalRed"">Error: " & HttpUtility.HtmlEncode(exc.Message) & "</div>"))
        End Sub

        Public Sub LogException(ByVal exc As Exception)
            Console.Error.WriteLine(exc.ToString())
        End Sub

    End Module

End Namespace

Namespace DotNetNuke.Services.Localization

    Public Class Localization

        Public Const SharedResourceFile As String = "~/App_Data/SharedResources"

        Public Shared Function GetString(ByVal key As String) As String
            Return GetString(key, SharedResourceFile)
        End Function

        ' Reads the value of data entry key from resourceFile & ".resx"; Nothing where there is none.
        Public Shared Function GetString(ByVal key As String, ByVal resourceFile As String) As String
            Dim doc As New XmlDocument
            doc.Load(Hosting.HostingEnvironment.MapPath(resourceFile & ".resx"))
            For Each node As XmlElement In doc.DocumentElement.GetElementsByTagName("data")
                If node.GetAttribute("name") = key Then Return node.Item("value").InnerText
            Next
            Return Nothing
        End Function

    End Class

End Namespace
