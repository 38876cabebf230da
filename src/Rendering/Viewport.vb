Namespace Rendering
    ''' <summary>
    ''' The window onto the viewing plane: Matrix takes viewing-plane coordinates to screen pixels and
    ''' MatrixInverse takes pixels back.
    ''' </summary>
    Public Class Viewport

        Public Property Matrix As System.Drawing.Drawing2D.Matrix

        ''' <summary>
        ''' A new inverted copy of Matrix on every read.
        ''' </summary>
        Public ReadOnly Property MatrixInverse As System.Drawing.Drawing2D.Matrix
            Get
                Dim inverse As System.Drawing.Drawing2D.Matrix = Matrix.Clone()
                inverse.Invert()
                Return inverse
            End Get
        End Property

    End Class
End Namespace
