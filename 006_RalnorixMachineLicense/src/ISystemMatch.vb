''' <summary>
''' Per-application matching rules registered with SystemMatch, which uses them in place of its
''' default installation and demo identifier comparisons.
''' </summary>
Public Interface ISystemMatch
    Function CheckInstallationMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean
    Function CheckDemoMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean
End Interface
