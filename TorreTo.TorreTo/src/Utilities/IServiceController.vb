' Service UI contract: a settings dialog shown over a parent form, plus images for running, paused
' and stopped states.
Imports System.Drawing
Imports System.Windows.Forms



Namespace Utilities
    Public Interface IServiceController

        Function ShowSettings(ByVal Parent As Form) As DialogResult
        ReadOnly Property RunningImage() As Image
        ReadOnly Property PausedImage() As Image
        ReadOnly Property StoppedImage() As Image

    End Interface
End Namespace
