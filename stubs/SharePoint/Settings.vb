' Stand-in for SharePoint, which is not rebuilt: the settings of the site that it reads, the appSettings
' of the application's configuration file (a site's Web.config). They are read from the file itself,
' since System.Web hides that file's appSettings once a request is made outside a served site.
Imports System.IO
Imports System.Xml.Linq

Namespace Microsoft.SharePoint

    Friend Module Settings

        Private ReadOnly s_values As Dictionary(Of String, String) = XDocument.Load(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile).Descendants("appSettings").Elements("add").ToDictionary(Function(setting) setting.Attribute("key").Value, Function(setting) setting.Attribute("value").Value)

        ' The logon user, DOMAIN\name.
        Public ReadOnly Property LogonUser() As String
            Get
                Return s_values("LogonUser")
            End Get
        End Property

        ' The folder that holds the site's folders and files, relative to the application's folder.
        Public ReadOnly Property SiteFolder() As String
            Get
                Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, s_values("SiteFolder")))
            End Get
        End Property

    End Module

End Namespace
