' Stand-in for GMap.NET, written for PinPoint from the calls the program makes: the collection type
' of GMapControl.Overlays and of each overlay's Markers, Routes and Polygons.
Imports System.Collections.ObjectModel

Namespace Global.GMap.NET.ObjectModel

    ''' <summary>
    ''' An ObservableCollection that tells its owner when an item comes or goes (so markers know their
    ''' overlay and overlays their control) and asks for a repaint after every change. Removing or
    ''' clearing never disposes the items.
    ''' </summary>
    Public Class GMapItemCollection(Of T)
        Inherits ObservableCollection(Of T)

        Private ReadOnly _attach As Action(Of T, Boolean)
        Private ReadOnly _changed As Action

        Friend Sub New(attach As Action(Of T, Boolean), changed As Action)
            _attach = attach
            _changed = changed
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As T)
            MyBase.InsertItem(index, item)
            _attach?.Invoke(item, True)
            _changed()
        End Sub

        Protected Overrides Sub SetItem(index As Integer, item As T)
            Dim old = Me(index)
            MyBase.SetItem(index, item)
            _attach?.Invoke(old, False)
            _attach?.Invoke(item, True)
            _changed()
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Dim old = Me(index)
            MyBase.RemoveItem(index)
            _attach?.Invoke(old, False)
            _changed()
        End Sub

        Protected Overrides Sub ClearItems()
            Dim old = Me.ToArray()
            MyBase.ClearItems()
            For Each entry In old
                _attach?.Invoke(entry, False)
            Next
            _changed()
        End Sub
    End Class

End Namespace
