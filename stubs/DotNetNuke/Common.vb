' Stand-in for the DotNetNuke portal framework (a host program no registry serves): the common
' helpers the module calls - page URLs, host settings, null values and the object filler CBO.
Imports System.Reflection

Namespace DotNetNuke.Common

    Public Module Globals

        ' The page that hosts the module; the stand-in has one portal with one page.
        Public Function NavigateURL() As String
            Return VirtualPathUtility.ToAbsolute("~/Default.aspx")
        End Function

        ''' <summary>
        ''' This stub ignores tabID and settings and only adds ?ctl=. DotNetNuke's NavigateURL
        ''' builds the page's address from the tab id.
        ''' </summary>
        Public Function NavigateURL(ByVal tabID As Integer, ByVal settings As Entities.Portals.PortalSettings, ByVal controlKey As String, ByVal ParamArray additionalParameters() As String) As String
            Dim url As String = NavigateURL() & "?ctl=" & HttpUtility.UrlEncode(controlKey)
            For Each parameter As String In additionalParameters
                url &= "&" & parameter
            Next
            Return url
        End Function

        ' host[:port] and the application path, without a trailing slash.
        Public Function GetDomainName(ByVal request As HttpRequest) As String
            Return request.Url.Authority & request.ApplicationPath.TrimEnd("/"c)
        End Function

        Public ReadOnly Property HostSettings() As Hashtable
            Get
                Return Entities.SettingsStore.GetSettings("host")
            End Get
        End Property

    End Module

End Namespace

Namespace DotNetNuke.Common.Utilities

    Public Class Null

        ''' <summary>
        ''' This matches DotNetNuke's -1.
        ''' </summary>
        Public Shared ReadOnly Property NullInteger() As Integer
            Get
                Return -1
            End Get
        End Property

        Public Shared Function IsNull(ByVal value As Object) As Boolean
            If value Is Nothing OrElse IsDBNull(value) Then Return True
            Return value.Equals(GetNull(value.GetType()))
        End Function

        ' The value that stands for "no value" in a property of the given type.
        Friend Shared Function GetNull(ByVal type As Type) As Object
            If type Is GetType(Integer) Then Return NullInteger
            If type Is GetType(DateTime) Then Return DateTime.MinValue
            If type Is GetType(String) Then Return Nothing
            If type.IsValueType Then Return Activator.CreateInstance(type)
            Return Nothing
        End Function

    End Class

    ' Fills business objects from data readers by matching column names to property names.
    Public Class CBO

        Public Shared Function FillObject(ByVal dr As IDataReader, ByVal objType As Type) As Object
            Try
                If dr.Read() Then Return CreateObject(dr, objType)
                Return Nothing
            Finally
                dr.Close()
            End Try
        End Function

        Public Shared Function FillCollection(ByVal dr As IDataReader, ByVal objType As Type) As ArrayList
            Dim list As New ArrayList
            Try
                While dr.Read()
                    list.Add(CreateObject(dr, objType))
                End While
            Finally
                dr.Close()
            End Try
            Return list
        End Function

        Public Shared Function InitializeObject(ByVal objObject As Object, ByVal objType As Type) As Object
            For Each prop As PropertyInfo In objType.GetProperties()
                If prop.CanWrite Then prop.SetValue(objObject, Null.GetNull(prop.PropertyType), Nothing)
            Next
            Return objObject
        End Function

        Private Shared Function CreateObject(ByVal dr As IDataReader, ByVal objType As Type) As Object
            Dim obj As Object = InitializeObject(Activator.CreateInstance(objType), objType)
            For i As Integer = 0 To dr.FieldCount - 1
                Dim prop As PropertyInfo = objType.GetProperty(dr.GetName(i), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If prop Is Nothing OrElse Not prop.CanWrite Then Continue For
                Dim value As Object = dr.GetValue(i)
                If IsDBNull(value) Then
                    value = Null.GetNull(prop.PropertyType)
                Else
                    value = Convert.ChangeType(value, prop.PropertyType, Globalization.CultureInfo.InvariantCulture)
                End If
                prop.SetValue(obj, value, Nothing)
            Next
            Return obj
        End Function

    End Class

End Namespace
