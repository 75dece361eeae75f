Namespace process

''' <summary>
''' Node states; each value is also the node's image index.
''' </summary>
Public Enum ProcessState As Integer
    LOCKED = 0
    IN_PROGRESS = 1
    DONE = 2
    NOT_REQUIRED = 3
End Enum

End Namespace
