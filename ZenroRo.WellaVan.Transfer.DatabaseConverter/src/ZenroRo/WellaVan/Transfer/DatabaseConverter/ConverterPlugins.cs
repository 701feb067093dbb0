using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel.Composition;
using ZenroRo.WellaVan.Transfer.Client.Plugins;

namespace ZenroRo.WellaVan.Transfer.DatabaseConverter
{
    [Export]
    sealed class ConverterPlugins
    {
        readonly IDictionary<string, ITaskInfoConfigurator> _configurators;
        [ImportingConstructor]
        public ConverterPlugins([ImportMany] IEnumerable<Lazy<ITaskInfoConfigurator, Core.Plugins.ITransferItemMetadata>> configurators)
        {
            if (configurators == null) throw new ArgumentNullException(nameof(configurators));
            this._configurators = configurators.ToDictionary(l => l.Metadata.Type, l => l.Value);
        }
        public IDictionary<string, ITaskInfoConfigurator> Configurators {
            get { return _configurators; }
        }
    }
}
