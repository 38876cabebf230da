Namespace Serialization

End Namespace
