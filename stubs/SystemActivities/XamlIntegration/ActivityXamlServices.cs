// Stand-in for System.Activities.XamlIntegration (not in Mono): loads a workflow definition from
// its XAML. The XAML is read as XML (Mono's XAML reader fails on the designer's attached members):
// the root <Activity x:Class> becomes a DynamicActivity with the x:Members as its arguments, the
// other elements become the activities and values they name (activities namespace, clr-namespace
// mappings, x: types), "[...]" values Visual Basic expressions, {x:Reference}/x:Name links are
// joined; designer-only members (other namespaces, attached properties) are skipped.
using System.Activities.Statements;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Windows.Markup;
using System.Xaml;
using System.Xml;
using System.Xml.Linq;
using Microsoft.VisualBasic.Activities;

namespace System.Activities.XamlIntegration
{
	public class ActivityXamlServicesSettings
	{
		/// <summary>Expressions are evaluated by the interpreter either way.</summary>
		public bool CompileExpressions { get; set; }
	}

	public static class ActivityXamlServices
	{
		public static Activity Load(XamlReader xamlReader, ActivityXamlServicesSettings settings)
		{
			var xml = FindXmlReader(xamlReader, 0) ?? throw new NotSupportedException("The XAML reader gives no access to its XML; load the workflow from a XamlXmlReader made over a stream.");
			return new Loader().Load(XDocument.Load(xml, LoadOptions.SetLineInfo).Root);
		}

		public static Activity Load(XamlReader xamlReader) => Load(xamlReader, new ActivityXamlServicesSettings());

		/// <summary>The XmlReader under a XamlXmlReader that has read nothing yet.</summary>
		private static XmlReader FindXmlReader(object owner, int depth)
		{
			if (owner == null || depth > 2)
				return null;
			foreach (var field in owner.GetType().GetFields(BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public))
			{
				var value = field.GetValue(owner);
				if (value is XmlReader reader)
					return reader;
				if (value != null && !field.FieldType.IsValueType && value.GetType().Namespace == "System.Xaml")
				{
					var found = FindXmlReader(value, depth + 1);
					if (found != null)
						return found;
				}
			}
			return null;
		}

		private sealed class Loader
		{
			private const string ActivitiesNamespace = "http://schemas.microsoft.com/netfx/2009/xaml/activities";
			private const string XamlNamespace = "http://schemas.microsoft.com/winfx/2006/xaml";
			private static readonly string[] ActivitiesClrNamespaces = { "System.Activities", "System.Activities.Statements", "Microsoft.VisualBasic.Activities", "System.Activities.XamlIntegration" };

			private static readonly Dictionary<string, Type> XamlTypes = new Dictionary<string, Type>
			{
				{ "String", typeof(string) }, { "Int32", typeof(int) }, { "Int64", typeof(long) }, { "Int16", typeof(short) },
				{ "Boolean", typeof(bool) }, { "Double", typeof(double) }, { "Single", typeof(float) }, { "Decimal", typeof(decimal) },
				{ "Object", typeof(object) }, { "TimeSpan", typeof(TimeSpan) }, { "DateTime", typeof(DateTime) }, { "Byte", typeof(byte) },
				{ "Char", typeof(char) }, { "Uri", typeof(Uri) }, { "Type", typeof(Type) }
			};

			private readonly Dictionary<string, object> named = new Dictionary<string, object>();
			private readonly List<Action> fixups = new List<Action>();

			private sealed class Reference
			{
				public string Name;
			}

			public Activity Load(XElement root)
			{
				Activity result;
				if (root.Name.NamespaceName == ActivitiesNamespace && root.Name.LocalName == "Activity")
					result = LoadDynamicActivity(root);
				else
					result = (Activity)Create(root);
				foreach (var fixup in fixups)
					fixup();
				return result;
			}

			private DynamicActivity LoadDynamicActivity(XElement root)
			{
				var className = (string)root.Attribute(XName.Get("Class", XamlNamespace));
				var activity = new DynamicActivity { Name = className };
				if (className != null)
					activity.DisplayName = className.Split('.').Last();
				var members = root.Element(XName.Get("Members", XamlNamespace));
				if (members != null)
				{
					foreach (var property in members.Elements(XName.Get("Property", XamlNamespace)))
					{
						var type = ParseTypeName((string)property.Attribute("Type"), property);
						activity.Properties.Add(new DynamicActivityProperty
						{
							Name = (string)property.Attribute("Name"),
							Type = type,
							Value = typeof(Argument).IsAssignableFrom(type) ? Activator.CreateInstance(type) : null
						});
					}
				}
				// Default values of the arguments: attributes named "Class.Argument".
				string shortName = activity.DisplayName + ".";
				foreach (var attribute in root.Attributes().Where(a => !a.IsNamespaceDeclaration && a.Name.LocalName.StartsWith(shortName, StringComparison.Ordinal)))
				{
					var name = attribute.Name.LocalName.Substring(shortName.Length);
					if (activity.Properties.Contains(name))
					{
						var property = activity.Properties[name];
						property.Value = FromText(attribute.Value, property.Type, root);
					}
				}
				var body = root.Elements().FirstOrDefault(e => e.Name.NamespaceName != XamlNamespace && !e.Name.LocalName.Contains(".") && ResolveType(e, false) != null);
				if (body != null)
				{
					var implementation = (Activity)Create(body);
					activity.Implementation = () => implementation;
				}
				return activity;
			}

			private object Create(XElement element)
			{
				if (element.Name.NamespaceName == XamlNamespace)
				{
					if (element.Name.LocalName == "Reference")
						return new Reference { Name = ((string)element.Attribute("Name") ?? element.Value).Trim() };
					if (element.Name.LocalName == "Null")
						return null;
				}
				var type = ResolveType(element, true);
				if (XamlTypes.ContainsValue(type) || type.IsEnum)
					return FromText(element.Value, type, element);
				if (typeof(Argument).IsAssignableFrom(type))
				{
					var text = element.Elements().Any() ? null : element.Value;
					if (text != null)
						return FromText(text, type, element);
					var expression = element.Elements().Select(Create).FirstOrDefault() as ActivityWithResult;
					var argument = (Argument)Activator.CreateInstance(type);
					typeof(Argument).GetProperty("Expression").SetValue(argument, expression);
					return argument;
				}

				var instance = Activator.CreateInstance(type);
				if (instance is Activity && element is IXmlLineInfo line && line.HasLineInfo())
					System.Activities.Debugger.SourceLocationProvider.Remember(instance, new System.Activities.Debugger.SourceLocation(null, line.LineNumber, line.LinePosition, line.LineNumber, line.LinePosition));
				var name = (string)element.Attribute(XName.Get("Name", XamlNamespace));
				if (name != null)
					named[name] = instance;
				foreach (var attribute in element.Attributes())
				{
					if (attribute.IsNamespaceDeclaration || attribute.Name.NamespaceName != "" || attribute.Name.LocalName.Contains("."))
						continue;
					SetMember(instance, attribute.Name.LocalName, attribute.Value, null, element);
				}
				var content = type.GetCustomAttributes(typeof(ContentPropertyAttribute), true).Cast<ContentPropertyAttribute>().FirstOrDefault()?.Name;
				var contentItems = new List<object>();
				foreach (var child in element.Elements())
				{
					int dot = child.Name.LocalName.LastIndexOf('.');
					if (dot > 0)
					{
						string owner = child.Name.LocalName.Substring(0, dot);
						if (IsOwner(type, owner))
						{
							var member = child.Name.LocalName.Substring(dot + 1);
							if (child.Elements().Any())
								SetMember(instance, member, null, child.Elements().Select(Create).ToList(), child, child.Elements().ToList());
							else
								SetMember(instance, member, child.Value, null, child);
						}
						continue; // an attached member of another type: designer data
					}
					if (child.Name.NamespaceName != XamlNamespace && ResolveType(child, false) == null)
						continue;
					contentItems.Add(Create(child));
				}
				if (contentItems.Count > 0 && content != null)
					SetMember(instance, content, null, contentItems, element, element.Elements().Where(e => !e.Name.LocalName.Contains(".")).ToList());
				else if (!element.HasElements && content != null && !string.IsNullOrWhiteSpace(element.Value))
					SetMember(instance, content, element.Value, null, element);
				return instance;
			}

			private static bool IsOwner(Type type, string owner)
			{
				for (var t = type; t != null; t = t.BaseType)
				{
					var name = t.Name;
					int tick = name.IndexOf('`');
					if ((tick < 0 ? name : name.Substring(0, tick)) == owner)
						return true;
				}
				return false;
			}

			private void SetMember(object instance, string member, string text, List<object> items, XElement context, List<XElement> itemElements = null)
			{
				var property = instance.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance)
					.Where(p => p.Name == member && p.GetIndexParameters().Length == 0)
					.OrderBy(p => Depth(p.DeclaringType)).LastOrDefault();
				if (property == null)
				{
					if (member == "Name" || member == "Key")
						return;
					throw new XamlException($"'{instance.GetType().Name}' has no member '{member}'.");
				}
				var type = property.PropertyType;
				if (text != null)
				{
					var value = FromText(text, type, context);
					if (value is Reference reference)
						fixups.Add(() => property.SetValue(instance, Resolve(reference)));
					else
						property.SetValue(instance, value);
					return;
				}

				var existing = property.GetValue(instance);
				if (existing is IDictionary dictionary)
				{
					var keyType = type.GetGenericArguments().FirstOrDefault() ?? typeof(object);
					for (int i = 0; i < items.Count; i++)
					{
						var key = (string)itemElements?[i].Attribute(XName.Get("Key", XamlNamespace));
						dictionary.Add(FromText(key, keyType, context), items[i]);
					}
					return;
				}
				var add = IsCollection(type) && (existing != null || !property.CanWrite) ? existing?.GetType().GetMethod("Add", new[] { ElementType(existing.GetType()) }) : null;
				if (add != null)
				{
					foreach (var item in items)
					{
						if (item is Reference reference)
							fixups.Add(() => add.Invoke(existing, new[] { Resolve(reference) }));
						else
							add.Invoke(existing, new[] { item });
					}
					return;
				}
				var single = items.FirstOrDefault();
				if (single is Reference link)
				{
					fixups.Add(() => property.SetValue(instance, Resolve(link)));
					return;
				}
				if (single != null && !type.IsInstanceOfType(single))
				{
					// An activity given where an argument is wanted: the argument takes it as its expression.
					if (typeof(Argument).IsAssignableFrom(type) && single is ActivityWithResult expression)
						single = Argument.Create(type.IsGenericType ? type.GetGenericArguments()[0] : expression.ResultType, DirectionOf(type), expression);
					else if (typeof(Argument).IsAssignableFrom(type) && single is Argument argument && !type.IsGenericType)
						single = argument;
				}
				property.SetValue(instance, single);
			}

			private static int Depth(Type type)
			{
				int depth = 0;
				for (; type != null; type = type.BaseType)
					depth++;
				return depth;
			}

			private static bool IsCollection(Type type) => type != typeof(string) && typeof(IEnumerable).IsAssignableFrom(type) && !typeof(Argument).IsAssignableFrom(type);

			private static Type ElementType(Type collection)
			{
				var enumerable = collection.GetInterfaces().Concat(new[] { collection }).FirstOrDefault(i => i.IsGenericType && i.GetGenericTypeDefinition() == typeof(ICollection<>));
				return enumerable?.GetGenericArguments()[0] ?? typeof(object);
			}

			private object Resolve(Reference reference)
			{
				if (!named.TryGetValue(reference.Name, out var value))
					throw new XamlException($"x:Reference '{reference.Name}' names nothing in the workflow.");
				return value;
			}

			private static ArgumentDirection DirectionOf(Type type)
			{
				if (typeof(OutArgument).IsAssignableFrom(type))
					return ArgumentDirection.Out;
				if (typeof(InOutArgument).IsAssignableFrom(type))
					return ArgumentDirection.InOut;
				return ArgumentDirection.In;
			}

			/// <summary>A member's value written as text: a reference, an expression or a literal.</summary>
			private object FromText(string text, Type type, XElement context)
			{
				if (text == null)
					return null;
				var trimmed = text.Trim();
				if (trimmed.StartsWith("{x:Reference ", StringComparison.Ordinal) && trimmed.EndsWith("}", StringComparison.Ordinal))
					return new Reference { Name = trimmed.Substring(13, trimmed.Length - 14).Trim() };
				if (trimmed == "{x:Null}")
					return null;
				bool isExpression = trimmed.Length >= 2 && trimmed[0] == '[' && trimmed[trimmed.Length - 1] == ']';
				string expression = isExpression ? trimmed.Substring(1, trimmed.Length - 2) : null;

				if (typeof(Argument).IsAssignableFrom(type))
				{
					var valueType = type.IsGenericType ? type.GetGenericArguments()[0] : typeof(object);
					var direction = DirectionOf(type);
					ActivityWithResult value;
					if (direction == ArgumentDirection.In)
						value = isExpression ? Expression(valueType, expression) : Literal(valueType, text);
					else if (isExpression)
						value = (ActivityWithResult)Activator.CreateInstance(typeof(VisualBasicReference<>).MakeGenericType(valueType), expression);
					else
						throw new XamlException($"'{text}' names no place for an out argument.");
					return Argument.Create(valueType, direction, value);
				}
				if (typeof(ActivityWithResult).IsAssignableFrom(type) && type.IsGenericType)
				{
					var valueType = type.GetGenericArguments()[0];
					return isExpression ? Expression(valueType, expression) : Literal(valueType, text);
				}
				if (type == typeof(Type))
					return ParseTypeName(trimmed, context);
				return WorkflowExecutor.Coerce(text, type);
			}

			private static ActivityWithResult Expression(Type type, string text) =>
				(ActivityWithResult)Activator.CreateInstance(typeof(VisualBasicValue<>).MakeGenericType(type), text);

			private static ActivityWithResult Literal(Type type, string text) =>
				(ActivityWithResult)Activator.CreateInstance(typeof(Literal<>).MakeGenericType(type), WorkflowExecutor.Coerce(text, type));

			private Type ResolveType(XElement element, bool required)
			{
				var typeArguments = (string)element.Attribute(XName.Get("TypeArguments", XamlNamespace));
				var arguments = typeArguments == null ? new Type[0] : SplitTypeList(typeArguments).Select(t => ParseTypeName(t, element)).ToArray();
				var type = FindType(element.Name.NamespaceName, element.Name.LocalName, arguments);
				if (type == null && required)
					throw new XamlException($"Unknown type '{element.Name.LocalName}' in '{element.Name.NamespaceName}'.");
				return type;
			}

			/// <summary>Type names as XAML writes them: "x:String", "InArgument(x:Int32)", "scg:List(x:String)".</summary>
			private Type ParseTypeName(string name, XElement context)
			{
				name = name.Trim();
				Type[] arguments = new Type[0];
				int open = name.IndexOf('(');
				if (open > 0 && name.EndsWith(")", StringComparison.Ordinal))
				{
					arguments = SplitTypeList(name.Substring(open + 1, name.Length - open - 2)).Select(t => ParseTypeName(t, context)).ToArray();
					name = name.Substring(0, open);
				}
				int colon = name.IndexOf(':');
				var ns = colon < 0 ? context.GetDefaultNamespace() : context.GetNamespaceOfPrefix(name.Substring(0, colon));
				var local = colon < 0 ? name : name.Substring(colon + 1);
				return FindType(ns?.NamespaceName ?? "", local, arguments) ?? throw new XamlException($"Unknown type '{name}'.");
			}

			private static IEnumerable<string> SplitTypeList(string list)
			{
				int depth = 0, start = 0;
				for (int i = 0; i < list.Length; i++)
				{
					if (list[i] == '(') depth++;
					else if (list[i] == ')') depth--;
					else if (list[i] == ',' && depth == 0)
					{
						yield return list.Substring(start, i - start).Trim();
						start = i + 1;
					}
				}
				yield return list.Substring(start).Trim();
			}

			private static Type FindType(string ns, string name, Type[] arguments)
			{
				string clrName = arguments.Length > 0 ? name + "`" + arguments.Length : name;
				Type type = null;
				if (ns == XamlNamespace)
					XamlTypes.TryGetValue(name, out type);
				else if (ns == ActivitiesNamespace)
					type = ActivitiesClrNamespaces.Select(n => typeof(Activity).Assembly.GetType(n + "." + clrName)).FirstOrDefault(t => t != null);
				else if (ns.StartsWith("clr-namespace:", StringComparison.Ordinal))
				{
					var parts = ns.Substring(14).Split(';');
					var assemblyPart = parts.Skip(1).FirstOrDefault(p => p.StartsWith("assembly=", StringComparison.Ordinal))?.Substring(9);
					string fullName = parts[0] + "." + clrName;
					if (!string.IsNullOrEmpty(assemblyPart))
					{
						try
						{
							type = Assembly.Load(assemblyPart).GetType(fullName);
						}
						catch (System.IO.IOException)
						{
						}
					}
					type = type ?? Type.GetType(fullName) ?? AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetType(fullName)).FirstOrDefault(t => t != null);
				}
				if (type != null && arguments.Length > 0)
					type = type.MakeGenericType(arguments);
				return type;
			}
		}
	}
}
