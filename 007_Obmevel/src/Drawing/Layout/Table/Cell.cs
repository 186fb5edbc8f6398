/*
 * Extends Group with a reference to its row, which stays null until Row is set.
 */
namespace Obmevel.Drawing.Layout.Table
{
  public class Cell : Group
  {
    private Row _row;           // 所属的行

    public Cell ()
    {
      this._row = null;
    }

    public Row Row
    {
      get { return this._row; }
      set { this._row = value; }
    }
  }
}
