' Declares Discussion as a subclass of DiscussionBase that adds no members of its own.
Namespace Discussions
Public Class Discussion
    Inherits DiscussionBase

End Class
End Namespace
