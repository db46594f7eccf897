''' <summary>
''' A tree node that also records a settings key's Root, SubRoot, FullKey and Value, and whether it
''' stands for a key or a value; the properties only store what callers set.
''' </summary>
Public Class ETreeNode
    Inherits TreeNode

    Private mRoot As String
    Private mSubRoot As String
    Private mNodeType As NodeTypeS
    Private mValue As String
    Private mFullKey As String

    ''' <summary>
    ''' Undefined is the first member and so the default, so a new node counts as Undefined until
    ''' NodeType is set.
    ''' </summary>
    Public Enum NodeTypeS
        Undefined
        Key
        Value
    End Enum


    Public Property Root As String
        Get
            Return mRoot
        End Get
        Set(value As String)
            mRoot = value
        End Set
    End Property

    Public Property SubRoot As String
        Get
            Return mSubRoot
        End Get
        Set(value As String)
            mSubRoot = value
        End Set
    End Property

    Public Property NodeType As NodeTypeS
        Get
            Return mNodeType
        End Get
        Set(value As NodeTypeS)
            mNodeType = value
        End Set
    End Property

    Public Property Value As String
        Get
            Return mValue
        End Get
        Set(value As String)
            mValue = value
        End Set
    End Property

    Public Property FullKey As String
        Get
            Return mFullKey
        End Get
        Set(value As String)
            mFullKey = value
        End Set
    End Property




    ''' <summary>
    ''' Uses the parameterless base constructor, so Text starts empty and is set by the caller.
    ''' </summary>
    Public Sub New()

    End Sub


End Class
