' Declares MainForm with no members, accessible only within its own assembly.
Namespace DesignerForms
Friend Class MainForm

End Class
End Namespace
