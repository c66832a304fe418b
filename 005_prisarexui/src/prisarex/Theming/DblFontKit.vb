' Declares empty DblFontFamily and DblFontKit classes in the prisarex.Theming namespace.
Imports prisarex.ui
Imports System.Drawing.Text

Namespace Global.prisarex.Theming

    Public Class DblFontFamily

    End Class

    Public Class DblFontKit

    End Class

End Namespace
