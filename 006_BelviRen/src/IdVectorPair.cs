/*
 * Pairs a string identifier with a WPF Vector, and both properties stay settable after
 * construction.
 */
namespace BelviRen {
  public class IdVectorPair {
    public IdVectorPair(string id, System.Windows.Vector v) {
      Vector = v;
      Id = id;
    }

    public System.Windows.Vector Vector {
      get;
      set;
    }

    public string Id {
      get;
      set;
    }
  }
}
