Option Strict On
Option Explicit On


Partial Public Class QuavaVanCategory

End Class
