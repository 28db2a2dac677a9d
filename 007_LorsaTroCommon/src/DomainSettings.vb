Imports System.DirectoryServices.AccountManagement

'This class contains any settings used while searching with directory services.  
'Whether they be for ldap, active directory or domain settings.

Public Class DomainSettings
    Public DefaultSettings As Boolean = True

    'Permissions for who can access the interface.  
    ' Defaults to the current domain.
    Public ContextType As ContextType = ContextType.Domain
    ''' <summary>
    ''' This stays Nothing until assigned, because no default domain name is set here.
    ''' </summary>
    Public DomainName As String

    'Default container for searching (optional)
    ' LDAP://container1;container2;container3
    ' Machine\container1
    Public ContainerName As String

    'Options for domain interface
    ' Optional
    Public ContextOptions As String

    Public UserName As String
    Public Password As String

    ''' <summary>
    ''' Version starts at 1 and, as a Byte, can only hold 0 to 255.
    ''' </summary>
    Public Version As Byte = 1
End Class
