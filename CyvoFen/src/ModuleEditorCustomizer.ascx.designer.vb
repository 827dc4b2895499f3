Option Strict On
Option Explicit On

Partial Public Class ModuleEditorCustomizer
End Class
