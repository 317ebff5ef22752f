''' <summary>
''' Declares no members, so instances carry no state or behaviour.
''' </summary>
Public Class GT_TwList_tmp

End Class
