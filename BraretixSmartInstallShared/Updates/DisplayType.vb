Imports System

Namespace Updates

    ''' --------------------------------------------------------------------------
    ''' ---------------------- End of Printable Region -------------------------
    ''' --------------------------------------------------------------------------
    ''' <summary>
    ''' Enumeration that specifies all the available choice that a user 
    ''' can have when asking for update status.
    ''' </summary>
    ''' --------------------------------------------------------------------------
    Public Enum DisplayType

        ''' --------------------------------------------------------------------------
        ''' <summary>
        ''' Indicates that no filter has been specified. Nothing will be displayed in this case.
        ''' </summary>        
        ''' --------------------------------------------------------------------------
        NothingSelected = -1

        ''' --------------------------------------------------------------------------
        ''' <summary>
        ''' Indicates that you want to display only the file that 
        ''' need to be updated in comparison with the server version.
        ''' </summary>
        ''' --------------------------------------------------------------------------
        ShowFilesNeedingUpdate = 0

        ''' --------------------------------------------------------------------------
        ''' <summary>
        ''' Indicates that you want to display only the file 
        ''' that are already installed (even if not in the last version).
        ''' </summary>    
        ''' --------------------------------------------------------------------------
        ShowInstalledFiles = 1

        ''' --------------------------------------------------------------------------
        ''' <summary>
        ''' Indicates that you want to display all the files loaded from the server file
        ''' </summary>    
        ''' --------------------------------------------------------------------------
        ShowAllFiles = 2

    End Enum

End Namespace
