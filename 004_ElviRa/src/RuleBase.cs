/*
 * Base for named rules: Initialize sets the name, falling back to the runtime class name when name
 * is null, then calls the overridable InternalInitialize. The instance ConditionalThrow uses that
 * name, so Initialize should run before it.
 */
using ElviRa.Meta;
using ElviRa.Relational;

namespace ElviRa
{
	public class RuleBase
	{
		private string _name;

		public void Initialize(IMetaModel meta, string name, string initializer)
		{
			_name = name??GetType().Name;
			InternalInitialize(meta, initializer);
		}
		protected virtual void InternalInitialize(IMetaModel meta, string initializer) {}

		public string Name => _name;

		protected static IfStatement ConditionalThrow(Predicate pred, string name) =>
			new IfStatement(pred, new ThrowStatement("Violation'" + name));

		protected IfStatement ConditionalThrow(Predicate pred) => ConditionalThrow(pred, Name);
	}
}
