' Stand-in for SharePoint, which is not rebuilt: the settings of the site (appSettings) that it reads.
Imports System.Configuration
Imports System.IO

Namespace Microsoft.SharePoint

    Friend Module Settings

        ' The logon user, DOMAIN\name.
        Public ReadOnly Property LogonUser() As String
            Get
                Return ConfigurationManager.AppSettings("LogonUser")
            End Get
        End Property

        ' The folder that holds the site's folders and files, relative to the application's folder.
        Public ReadOnly Property SiteFolder() As String
            Get
                Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("SiteFolder")))
            End Get
        End Property

    End Module

End Namespace
