' Under Mono, a printer page's Graphics (libgdiplus) places shapes and text layout boxes in points
' while the code draws in hundredths of an inch: boxed text is clipped away and lines drift from
' the text. Drawing in points scaled to hundredths keeps the page as it is on Windows, where this
' does nothing. Compiled by BelbeTor and, linked, by TortaLix.
Module modMonoPrint

    Public Sub FixPrinterUnits(sender As Object, g As Graphics)
        If Type.GetType("Mono.Runtime") Is Nothing OrElse Not TypeOf sender Is Printing.PrintDocument Then Return
        g.PageUnit = GraphicsUnit.Point
        g.ScaleTransform(0.72F, 0.72F)
    End Sub

End Module
