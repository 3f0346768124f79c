Imports Newtonsoft.Json
Imports GMap.NET.MapProviders
Imports System.Management

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Options
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
End Class
