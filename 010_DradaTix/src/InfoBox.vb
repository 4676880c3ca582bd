''' <summary>
''' Shown by installSW while an installer runs; InfoLabel holds the step in progress.
''' </summary>
Public Class InfoBox

End Class
