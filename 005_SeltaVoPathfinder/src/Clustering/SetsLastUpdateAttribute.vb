Namespace Clustering
  ''' <summary>
  ''' Whenever a property with this attribute is set, the LastUpdate property on the containing ClusterItem will also be updated
  ''' </summary>
  <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Property Or AttributeTargets.Field, Inherited:=False, AllowMultiple:=False)>
  Public Class SetsLastUpdateAttribute
    Inherits Attribute
  End Class

End Namespace
