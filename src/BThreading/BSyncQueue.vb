Namespace BThreading

''' <summary>Conserva una coda (FIFO) syncronizzata di oggetti.</summary> 
Public Class BSyncQueue
    
    Private m_Queue As New Queue

    ''' <summary>Toglie un elemento dalla coda.</summary> 
    Function Dequeue() As Object
        ' Each call wraps the same inner queue, so every wrapper locks on one shared object.
        ' Dequeue throws when the queue is empty.
        Return Queue.Synchronized(m_Queue).Dequeue()
    End Function

    ''' <summary>Inserisce un elemento in fondo alla coda.</summary> 
    Sub Enqueue(obj As Object)
        Queue.Synchronized(m_Queue).Enqueue(obj)
    End Sub

    ''' <summary>Conta gli elementi in attesa.</summary> 
    ReadOnly Property Count() As Integer
        Get
            Return Queue.Synchronized(m_Queue).Count
        End Get
    End Property

End Class
End Namespace
