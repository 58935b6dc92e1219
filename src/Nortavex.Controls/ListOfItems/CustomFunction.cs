/*
 * Registers custom functions with the DevExpress criteria language. Register wraps a delegate in
 * CustomFunctionOperatorFormattable, which gives the function its name, evaluates by calling the
 * delegate, formats calls as Name(args) and reports T as the result type. RegisterGetItemID adds
 * GetItemID, which turns a GUID string into an item ID through the portal. Each result is cached
 * per GUID for the life of the process.
 */
using System;
using System.Collections.Generic;
using DevExpress.Data.Filtering;
using OblaTec.BW2Browser;

namespace Nortavex.Controls.ListOfItems
{
  public static class CustomFunction
  {

    /// <summary>
    /// The cache is static, so every criteria evaluation in the process shares it, and it has no
    /// eviction.
    /// </summary>
    private static readonly IDictionary<string, long> itemIds = new Dictionary<string, long>();

    public static void Register<T>(string name, Func<object[], T> evaluateFunc)
    {
      CriteriaOperator.RegisterCustomFunction(new CustomFunctionOperatorFormattable<T>(name, evaluateFunc));
    }

    public static void RegisterGetItemID()
    {
      Register<long>("GetItemID", (operands) =>
      {
        var guid = operands[0].ToString();
        try
        {
          if (!itemIds.TryGetValue(guid, out var result))
          {
            result = Portal.CurrentInstance.GetItemIDbyGUID(guid);
            itemIds.Add(guid, result);
          }

          return result;
        }
        catch (Exception exception)
        {
          Portal.CurrentInstance.Trace.Log(exception, nameof(CustomFunction));
          // A failed lookup is logged and yields 0. Nothing is cached in that case, so the next
          // call for the same GUID tries the portal again.
          return 0;
        }
      });
    }

  }

  internal class CustomFunctionOperatorFormattable<T> : ICustomFunctionOperatorFormattable
  {

    private readonly Func<object[], T> evaluateFunc;

    public CustomFunctionOperatorFormattable(string name, Func<object[], T> evaluateFunc)
    {
      Name = name;
      this.evaluateFunc = evaluateFunc;
    }

    public string Name { get; private set; }

    public object Evaluate(params object[] operands)
    {
      return evaluateFunc(operands);
    }

    public string Format(Type providerType, params string[] operands)
    {
      // Example: Name "GetItemID" with operands "[Guid]" and "1" gives "GetItemID([Guid], 1)".
      return $"{Name}({string.Join(", ", operands)})";
    }

    public Type ResultType(params Type[] operands)
    {
      return typeof(T);
    }

  }

}
