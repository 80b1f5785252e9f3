Partial Class Gestion_Circuitos
    Inherits System.Windows.Forms.Form

End Class
