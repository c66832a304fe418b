' Caches images of standard system icons in an ImageList of fixed size and colour depth, adding
' each icon on first request. GetSystemIconImage maps a TSystemIcon to its SystemIcons icon,
' appends it, and records its index in a hashtable so later calls return the stored image. A
' shared 16x16, 8-bit instance is built by the static constructor.
Namespace trig.windows
Public Class TSystemIconList
	Public Shared Default_16x16_8 As TSystemIconList

    Shared Sub New()
        ' Runs before any shared member is used, so Default_16x16_8 is ready on first access.
        Default_16x16_8 = New TSystemIconList(New Size(16, 16), ColorDepth.Depth8Bit)
    End Sub

    Public Shared Function GetSystemIcon(ByVal i As TSystemIcon) As System.Drawing.Icon
        Select Case i
            Case TSystemIcon.Error
                Return SystemIcons.Error
            Case TSystemIcon.Application
                Return SystemIcons.Application
            Case TSystemIcon.Asterisk
                Return SystemIcons.Asterisk
            Case TSystemIcon.Exclamation
                Return SystemIcons.Exclamation
            Case TSystemIcon.Hand
                Return SystemIcons.Hand
            Case TSystemIcon.Information
                Return SystemIcons.Information
            Case TSystemIcon.Question
                Return SystemIcons.Question
            Case TSystemIcon.Warning
                Return SystemIcons.Warning
            Case TSystemIcon.WinLogo
                Return SystemIcons.WinLogo
        End Select

        Return Nothing
    End Function

	Private m_List As New ImageList
	''' <summary>
	''' TSystemIcon to index in m_List; values without an icon, such as Undefined, are never stored
	''' and are looked up again on each call.
	''' </summary>
	Private m_Tbl As Hashtable

    Friend Sub New(ByVal size As Size, ByVal colorDepth As ColorDepth)
        m_List.ImageSize = size
        m_List.ColorDepth = colorDepth

        m_Tbl = New Hashtable
    End Sub

    Public Function GetSystemIconImage(ByVal i As TSystemIcon) As System.Drawing.Image
        If Not m_Tbl.Contains(i) Then
            Dim ic As System.Drawing.Icon
            ic = GetSystemIcon(i)
            If ic Is Nothing Then
                Return Nothing
            End If

            m_List.Images.Add(ic)

            ' Add appends, so the new image sits at the last index.
            Dim newIndex As Integer = m_List.Images.Count - 1

            m_Tbl.Item(i) = newIndex

            Return m_List.Images.Item(newIndex)
        Else
            Dim index As Integer = CInt(m_Tbl.Item(i))

            Return m_List.Images(index)
        End If
    End Function
End Class
End Namespace
