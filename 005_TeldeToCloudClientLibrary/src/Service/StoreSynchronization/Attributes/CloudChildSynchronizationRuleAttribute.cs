/*
 * Attribute holding a list of child type names as strings. Type arguments are converted to partial
 * assembly-qualified names so they can sit beside names that are given directly.
 */
using TeldeTo.Cloud.ClientLibrary.Extensions;
using System.Runtime.Versioning;

namespace TeldeTo.Cloud.ClientLibrary.Service.StoreSynchronization.Attributes;

public class CloudChildSynchronizationRuleAttribute : Attribute
{
	public IEnumerable<string> ChildTypeNames { get; set; }

	public CloudChildSynchronizationRuleAttribute(params Type[] childTypes)
	{
		ChildTypeNames = (from t in childTypes
			select t.GetPartialAssemblyQualifiedName()).ToArray();
	}

	public CloudChildSynchronizationRuleAttribute(params string[] childTypeNames)
	{
		ChildTypeNames = childTypeNames;
	}

	public CloudChildSynchronizationRuleAttribute(Type[] childTypes, string[] childTypeNames = null)
	{
		// Union drops duplicates, so a type passed both as a Type and as its matching name appears
		// once; a null name array counts as empty.
		ChildTypeNames = (from t in childTypes
			select t.GetPartialAssemblyQualifiedName()).Union(childTypeNames ?? Array.Empty<string>()).ToArray();
	}
}
