using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Reflection;
using System.Threading.Tasks;
using RazorLight;
using RazorLight.Razor;

namespace Nortavex.HtmlRazorEngine
{
    /// <summary>A compiled template, rendered with <see cref="IRazorEngine.Render"/>.</summary>
    public interface IRazorTemplate
    {
    }

    /// <summary>Compiles Razor templates and renders them with a model.</summary>
    public interface IRazorEngine
    {
        IRazorTemplate CompileTemplate<TModel>(string template);

        string Render(IRazorTemplate template, object model);
    }

    /// <summary>Base of the models that templates are rendered with.</summary>
    public abstract class RazorModelBase
    {
    }

    /// <summary>
    /// Hands the templates on to RazorLight: one RazorLight engine per model assembly (the
    /// template is compiled against that assembly and the ones it references), its compiled
    /// templates kept in memory under a key of their own.
    /// </summary>
    public class RazorEngine : IRazorEngine
    {
        sealed class Template : IRazorTemplate
        {
            public RazorLightEngine Engine;
            public string Key;
        }

        sealed class Project : RazorLightProject
        {
            public readonly ConcurrentDictionary<string, string> Templates = new ConcurrentDictionary<string, string>();

            public override Task<RazorLightProjectItem> GetItemAsync(string templateKey)
            {
                return Task.FromResult<RazorLightProjectItem>(new TextSourceRazorProjectItem(templateKey, Templates.TryGetValue(templateKey, out var text) ? text : null));
            }

            public override Task<IEnumerable<RazorLightProjectItem>> GetImportsAsync(string templateKey)
            {
                return Task.FromResult<IEnumerable<RazorLightProjectItem>>(new RazorLightProjectItem[0]);
            }
        }

        readonly ConcurrentDictionary<Assembly, Tuple<RazorLightEngine, Project>> engines = new ConcurrentDictionary<Assembly, Tuple<RazorLightEngine, Project>>();

        public IRazorTemplate CompileTemplate<TModel>(string template)
        {
            var engine = engines.GetOrAdd(typeof(TModel).Assembly, assembly =>
            {
                var project = new Project();
                return Tuple.Create(new RazorLightEngineBuilder().UseProject(project).SetOperatingAssembly(assembly).UseMemoryCachingProvider().Build(), project);
            });
            var key = Guid.NewGuid().ToString("N");
            engine.Item2.Templates[key] = template;
            engine.Item1.CompileTemplateAsync(key).GetAwaiter().GetResult();
            return new Template { Engine = engine.Item1, Key = key };
        }

        public string Render(IRazorTemplate template, object model)
        {
            var compiled = (Template)template;
            return compiled.Engine.CompileRenderAsync(compiled.Key, model).GetAwaiter().GetResult();
        }
    }

    /// <summary>Registers the engine for the previewers that take an <see cref="IRazorEngine"/>.</summary>
    public class Startup : IStartup
    {
        public void Init()
        {
            ContainerFactory.Register<RazorEngine, IRazorEngine>();
        }

        public void Dispose()
        {
        }
    }
}
