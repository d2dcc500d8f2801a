Imports System.Net.Http.Headers
Imports System.Net.Http.Formatting
Imports System.Net.Http
Imports System.Web
Imports System.Text.Json
Imports Newtonsoft.Json


Namespace Nexus
Partial Public Class Form1

End Class
End Namespace
