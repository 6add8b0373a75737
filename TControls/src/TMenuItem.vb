''' <summary>
''' A menu item that carries a Tag, for menus whose items stand for values (the headset-button
''' actions). Here the base Menu already holds the Tag, so nothing is added to it.
''' </summary>
Public Class TMenuItem : Inherits MenuItem
End Class
