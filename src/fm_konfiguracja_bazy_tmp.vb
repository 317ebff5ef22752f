Imports ADODB
''' <summary>
''' This declaration adds no members of its own to the class.
''' </summary>
Public Class fm_konfiguracja_bazy_tmp

End Class
