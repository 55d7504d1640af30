' Names the two test script languages, VB as 0 and CS as 1.
Imports System.Security
Imports System.CodeDom.Compiler
Imports System.Security.Policy
Imports System.Security.Permissions

Friend Enum TestScriptLanguage
    VB = 0
    CS = 1
End Enum
