namespace FENDAZA.Controls.ExFlowLayoutPanel.DragDropSupport
{
    using System.Drawing;

    /// <summary>
    /// 比較交換するための汎用化メソッドが定義されます。
    /// </summary>
    public interface IComparablePoint
    {
        /// <summary>
        /// Returns a negative number when p lies before this item, 0 when p is inside it and a
        /// positive number when p lies after it; the binary search relies on this order.
        /// </summary>
        int ComparePoint(Point p);
    }

    /// <summary>
    /// DragSource を実装するためのインターフェイスです。
    /// </summary>
    interface IDragSource
    {
        /// <summary>
        /// 自分がドラッグソースなら true を、自分がドラッグソースでないなら false を返す。
        /// </summary>
        bool IsSource { get; }
    }
}
