Imports System.Data.SQLite

''' <summary>
''' A Form subclass; this file adds no members of its own.
''' </summary>
Partial Public Class FrmKirimQslku
    Inherits System.Windows.Forms.Form

End Class
