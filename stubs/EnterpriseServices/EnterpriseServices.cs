// Stand-in for COM+ (System.EnterpriseServices), which does not run under Mono: a plain library
// with only the members that this program's serviced components use. It does COM+'s part plainly:
// a new component gets its construction string through Construct - the one configured for it,
// as the COM+ catalog would hold it (the host program's appSettings entry named after the
// component's full type name), else its ConstructionEnabled Default - and then Activate; Dispose
// calls Deactivate. IsCallerInRole answers from Thread.CurrentPrincipal. No transactions, object
// pooling or queues are rebuilt: their attributes are only accepted.
using System.Configuration;
using System.Threading;

namespace System.EnterpriseServices
{
	public class ServicedComponent : IDisposable
	{
		public ServicedComponent()
		{
			var construction = (ConstructionEnabledAttribute)Attribute.GetCustomAttribute(GetType(), typeof(ConstructionEnabledAttribute));
			if (construction != null)
				Construct(ConfigurationManager.AppSettings[GetType().FullName] ?? construction.Default);
			Activate();
		}

		protected virtual void Construct(string s) { }

		protected virtual void Activate() { }

		protected virtual void Deactivate() { }

		protected virtual bool CanBePooled() { return false; }

		public void Dispose() { Deactivate(); }
	}

	public static class ContextUtil
	{
		public static bool IsCallerInRole(string role) { return Thread.CurrentPrincipal.IsInRole(role); }

		public static void SetComplete() { }

		public static void SetAbort() { }
	}

	public enum TransactionOption { Disabled, NotSupported, Supported, Required, RequiresNew }

	[AttributeUsage(AttributeTargets.Class)]
	public sealed class ConstructionEnabledAttribute : Attribute
	{
		public string Default { get; set; } = "";
	}

	[AttributeUsage(AttributeTargets.Class)]
	public sealed class TransactionAttribute : Attribute
	{
		public TransactionAttribute(TransactionOption val) { }
	}

	[AttributeUsage(AttributeTargets.Class)]
	public sealed class ObjectPoolingAttribute : Attribute
	{
		public ObjectPoolingAttribute() { }

		public ObjectPoolingAttribute(bool enable) { Enabled = enable; }

		public bool Enabled { get; set; }
		public int MinPoolSize { get; set; }
		public int MaxPoolSize { get; set; }
		public int CreationTimeout { get; set; }
	}

	[AttributeUsage(AttributeTargets.Class)]
	public sealed class JustInTimeActivationAttribute : Attribute
	{
		public JustInTimeActivationAttribute(bool val) { }
	}

	[AttributeUsage(AttributeTargets.Method)]
	public sealed class AutoCompleteAttribute : Attribute
	{
		public AutoCompleteAttribute() { }

		public AutoCompleteAttribute(bool val) { }
	}

	[AttributeUsage(AttributeTargets.Interface | AttributeTargets.Class)]
	public sealed class InterfaceQueuingAttribute : Attribute { }
}
