Imports System.Collections

''' <summary>
''' Holds per-application match overrides keyed by application name. Without an override, the
''' built-in rules below apply.
''' </summary>
Public Class SystemMatch
    'A matched system will have identifiers in common with the licensed system

    Shared Matches As Hashtable = New Hashtable

    ''' <summary>
    ''' Register a new match process for use with PortableRegistration. This method
    ''' for installation and demonstration matching is highly customizable, but in most circumstances
    ''' you should accept the default (leave it alone to have it used automatically).
    ''' </summary>
    ''' <remarks>
    ''' <para>Register a new customized match or shim process for use with SystemMatching</para>
    ''' <para>The parameters are:</para>
    ''' <para>ApplicationName - May be the name of the unsigned or signed assembly</para>
    ''' <para>MatchFunctions - an object that implements the ISystemMatch interface</para>
    ''' </remarks>
    Sub RegisterMatchProcess(ByVal ApplicationName As String, ByVal MatchFunctions As ISystemMatch)
        ' Removing before adding means the last registration for a name wins and no duplicate-key
        ' exception is thrown.
        SyncLock Matches.SyncRoot
            If Matches.Contains(ApplicationName) Then
                Matches.Remove(ApplicationName)
            End If
            Matches.Add(ApplicationName, MatchFunctions)
        End SyncLock
    End Sub

    Friend Shared Function CheckInstallationMatch(ByVal AppName As String, ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean
        SyncLock Matches.SyncRoot
            ' A registered matcher alone decides the result, and the default loop is skipped.
            If Matches.Contains(AppName) Then
                Dim matchfunc As ISystemMatch = CType(Matches(AppName), ISystemMatch)
                Return matchfunc.CheckInstallationMatch(Identifiers, ExistingEntries)
            End If
        End SyncLock

        'Default behavior to build in - if there aren't any hardware entries that match it never matches 


        'Typically unless we're doing desktop and mobile licensing, the tablés won't match and we get no match
        'return false -- there were no items with the same value,type and algorithm

        For Each sysinf As SystemIdentifierInfo In Identifiers
            ' One identifier equal to any existing entry is enough. An empty array on either side
            ' gives False.
            For Each hw As SystemIdentifierInfo In ExistingEntries
                If sysinf.Equals(hw) Then
                    Return True
                End If
            Next
        Next

        Return False


    End Function

    Friend Shared Function CheckDemoMatch(ByVal AppName As String, ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean
        SyncLock Matches
            ' As with installation, a registered matcher replaces the default rule.
            If Matches.Contains(AppName) Then
                Dim matchfunc As ISystemMatch = CType(Matches(AppName), ISystemMatch)
                Return matchfunc.CheckDemoMatch(Identifiers, ExistingEntries)
            End If
        End SyncLock

        'For a demo install we act the same when a system is not registered.  We don't have to match hardware records

        'Default behavior is that there must be hardware that matches (all) the identifiers.

        Dim bIdFound As Boolean = False

        ' Every identifier must equal some existing entry. Example: identifiers A and B against
        ' entries A and C fail on B. An empty Identifiers array gives True.
        For Each sysinf As SystemIdentifierInfo In Identifiers
            For Each hw As SystemIdentifierInfo In ExistingEntries
                If sysinf.Equals(hw) Then
                    bIdFound = True
                    Exit For

                End If
            Next
            If Not bIdFound Then
                Return False
            End If
            ' Reset so the next identifier needs its own match.
            bIdFound = False
        Next

        Return True


    End Function


End Class
