Namespace Clustering
  ''' <summary>
  ''' Whenever this attribute is set on a class, it effectivly disables Cluster.Item behavior for all objects of this type.
  ''' </summary>
  <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Property Or AttributeTargets.Field, Inherited:=False, AllowMultiple:=False)>
  Public Class ClusterNoSyncAttribute
    Inherits Attribute
  End Class

End Namespace
