''' <summary>
''' IStartup
''' </summary>
''' <remarks>
''' Interface to support a method by business objects to start other corporate objects classes 
''' </remarks>
''' <history>
''' 	09/09/2005	Created
''' </history>
Public Interface IStartUp
    ''' <summary>
    ''' Called on the server so a business object can start other object classes.
    ''' </summary>
    Sub ServerStart()

End Interface
