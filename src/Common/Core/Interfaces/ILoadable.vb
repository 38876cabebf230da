Namespace Common.Core.Interfaces

    ''' <summary>
    ''' Implements a method to Load another object, used mainly to copy or clone another similar object.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <remarks></remarks>
    Public Interface ILoadable(Of T)

        ''' <summary>
        ''' Loads this daughter object with another object
        ''' </summary>
        ''' <param name="item">Item to load as self</param>
        ''' <remarks></remarks>
        Sub Load(ByVal item As T)

    End Interface

End Namespace
