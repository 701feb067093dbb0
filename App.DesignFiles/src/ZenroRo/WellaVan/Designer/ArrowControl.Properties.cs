using App.DesignFiles;

namespace ZenroRo.WellaVan.Designer {
  public partial class ArrowControl {
    public Image None {
      get { return this.none; }
    }

    public Image Up {
      get { return this.up; }
    }

    public Image Down {
      get { return this.down; }
    }

    public Image Both {
      get { return this.both; }
    }

    public ArrowSource Source {
      get { return this.source; }
    }

    public override string Type {
      get { return "TArrowDisplay"; }
    }
  }
}
