namespace Nortavex.FullTextSearch
{
  /// <summary>
  /// A provider of full-text index definitions that another part registers in the container; when
  /// one is registered, it serves <see cref="IFTIndexDefinitionProvider"/> in place of the built-in
  /// <see cref="FTIndexDefinitionProvider"/>.
  /// </summary>
  public interface ICustomFTIndexDefinitionProvider : IFTIndexDefinitionProvider
  {
  }
}
