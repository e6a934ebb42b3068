Namespace DORDARO
'Zeigt das Protokoll DORDARO_Prot.txt an, gefüllt über "Protokoll anzeigen" im Orb-Menü
Public Class FormProt

End Class
End Namespace
