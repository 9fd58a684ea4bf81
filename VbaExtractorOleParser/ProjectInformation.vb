''' <summary>
''' Holds project-wide settings such as platform, locale, naming, help and version. The code page is
''' a raw Short, so numbers outside the Codepage enum still fit.
''' </summary>
Public Structure ProjectInformation
    Dim SysKind As SysKind
    ''' <summary>
    ''' Local ID
    ''' </summary>
    ''' <remarks>Win-1252: 1033</remarks>
    Dim Lcid As Lcid

    Dim LcidInvoke As Lcid
    Dim Codepage As Short
    Dim Name As String
    Dim Description As String
    Dim HelpFilePath As String

    Dim HelpContext As Integer
    Dim LibFlags As Integer

    Dim VersionMajor As Integer
    Dim VersionMinor As Short

    Dim Constants As String
End Structure
