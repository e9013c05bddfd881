using System;

namespace gecko.runtime
{
  /// <summary>
  /// Id and label pair, for example an entry of a drop-down list.
  /// </summary>
  [Serializable]
  public class myItems
  {
    #region Ausfuehrung
    // entlehnt von der Klasse, mit der man drop down Listen ohne Ausführung in C# füllen kann
    #endregion

    #region Declaration
    // properties
    public string strID { get; private set; }
    public string strBEZ { get; private set; }

    #endregion

    #region Constructors
    public myItems(string id, string bez)
    {
      this.strID = id;
      this.strBEZ = bez;
    }
    #endregion
  }
}  // of namespace
