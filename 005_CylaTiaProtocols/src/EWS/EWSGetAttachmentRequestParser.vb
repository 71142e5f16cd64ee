Namespace EWS

End Namespace
