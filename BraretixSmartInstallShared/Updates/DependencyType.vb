Imports System

Namespace Updates

    ''' --------------------------------------------------------------------------
    ''' ---------------------- End of Printable Region -------------------------
    ''' --------------------------------------------------------------------------
    ''' <summary>
    ''' Enumeration that determine the type of a dependency.
    ''' </summary>
    ''' --------------------------------------------------------------------------
    <Flags()> Public Enum DependencyType

        ''' --------------------------------------------------------------------------
        ''' <summary>
        ''' Indicates that the dependency is required.
        ''' </summary>        
        ''' --------------------------------------------------------------------------
        Required = 1

        ''' --------------------------------------------------------------------------
        ''' <summary>
        ''' Indicates that the dependency is optional.
        ''' </summary>        
        ''' --------------------------------------------------------------------------
        [Optional] = 1 << 1

        ''' --------------------------------------------------------------------------
        ''' <summary>
        ''' Represents a special dependency that indicates that the "current objects should be 
        ''' updated before the specified dependency".
        ''' </summary>        
        ''' --------------------------------------------------------------------------
        InstalledBefore = 1 << 2

        ''' --------------------------------------------------------------------------
        ''' <summary>
        ''' Represents a special dependency that indicates that the "current objects should be 
        ''' updated after the specified dependency".
        ''' </summary>        
        ''' --------------------------------------------------------------------------
        InstalledAfter = 1 << 3


    End Enum

End Namespace
