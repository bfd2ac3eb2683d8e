''' <summary>
''' Holds the per-context DTE2 object that the other modules read.
''' </summary>
Public Module _ApplicationObjects
    <ContextStatic()> Public DTE As EnvDTE80.DTE2
End Module
