' Stand-in for the third-party VbPowerPack control library, which no package registry serves:
' BlendPanel is a plain panel here, without the gradient background of the real one.
Public Class BlendPanel
    Inherits System.Windows.Forms.Panel
End Class
