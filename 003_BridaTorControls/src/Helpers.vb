' Fits a badge drawing into a container panel. SizeImageToArea keeps the badge's own size when it
' fits; otherwise it scales the badge to the container's height or width minus 3, keeping the
' badge's aspect ratio. The file also defines the badge type enum.
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows
Imports System.Windows.Forms
Imports ZXing
Imports ZXing.Presentation

Public Class Helpers
    Public Shared Sub SizeImageToArea(ByVal dv As DrawingViewer,
                                      ByVal pnlBadgeContainer As Panel,
                                      ByRef cpBorder As Panel)
        ' If the viewer is missing or not open, nothing happens and cpBorder keeps its current
        ' size.
        If dv IsNot Nothing Then
            If dv.IsOpen Then
                Dim iHeight As Integer = dv.GetBadgeHeight
                Dim iWidth As Integer = dv.GetBadgeWidth

                Dim iContainerHeight As Integer = pnlBadgeContainer.Height
                Dim iContainerWidth As Integer = pnlBadgeContainer.Width

                ' The badge is scaled only when it is too big, that is, when either side exceeds
                ' the container; a smaller badge is never enlarged.
                If iHeight > iContainerHeight Or iWidth > iContainerWidth Then

                    Dim dBadgeProportion As Decimal = CDec(iHeight / iWidth)
                    Dim dContainerProportion As Double = iContainerHeight / iContainerWidth

                    Dim bUseHeightAsBase As Boolean = False
                    ' Picks the limiting side. For example, a 400-high, 200-wide badge (ratio 2)
                    ' in a 300-high, 500-wide panel (ratio 0.6) is bounded by height: the result
                    ' is 297 high and CInt(148.5) = 148 wide.
                    If dBadgeProportion > 1 And dContainerProportion < 1 Then
                        bUseHeightAsBase = True
                    ElseIf dBadgeProportion < 1 And dContainerProportion > 1 Then
                        bUseHeightAsBase = False
                    ElseIf dBadgeProportion > dContainerProportion Then
                        bUseHeightAsBase = True
                    Else
                        bUseHeightAsBase = False
                    End If

                    If bUseHeightAsBase Then
                        cpBorder.Height = iContainerHeight - 3
                        cpBorder.Width = CInt((iContainerHeight - 3) * (iWidth / iHeight))
                    Else
                        ' A width-bound example: a 100-high, 400-wide badge in a 300 by 300 panel
                        ' has ratio 0.25, giving CInt(74.25) = 74 high by 297 wide.
                        cpBorder.Height = CInt(dBadgeProportion * (iContainerWidth - 3))
                        cpBorder.Width = iContainerWidth - 3
                    End If
                Else
                    cpBorder.Height = iHeight
                    cpBorder.Width = iWidth
                End If
            End If
        End If
    End Sub

    Public Enum BADGE_TYPE
        USER
        USER_MULTIPLE
        ITEM
        ITEM_MULTIPLE
    End Enum
End Class
