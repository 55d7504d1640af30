Public Interface ISystemIdentifier

    'We use an interface rather than an object as a way to prevent the 
    'dependency loading, perf disaster we had in the previous version


    ReadOnly Property Name() As String 'The level-1 name of the identifier

    ''' <summary>
    ''' One identifier name can carry several values.
    ''' </summary>
    ReadOnly Property Values() As String()


End Interface
