/*
 * Declares a drawing surface: a read-only Content collection, one parameterless factory per
 * element kind (labels, lines, shapes, text, images, groups, tables, grids, lists, rules), Draw
 * and Measure passes that both take an IGraphics, DropLayout, and conversions between site and
 * view coordinates. Each conversion direction has two overloads, one taking separate x and y
 * floats and one taking a PointF.
 */
using System.Collections.Generic;
using System.Drawing;
using Obmevel.Drawing.Layout.Grid;
using Obmevel.Drawing.Layout.List;
using Obmevel.Drawing.Layout.Shape;
using Obmevel.Drawing.Layout.Shape.Commands;
using Obmevel.Drawing.Layout.Table;
using Obmevel.Drawing.Layout.Text;
using Obmevel.Drawing.Layout.Text.Atoms;

namespace Obmevel.Drawing.Layout
{
    public interface ISite
    {
        ElementCollection Content { get; }

        Label AddLabel();

        Line AddLine();

        Polyline AddPolyline();

        Shape.Rectangle AddRectangle();

        RoundRect AddRoundRect();

        Arc AddArc();

        Pie AddPie();

        Chord AddChord();

        Ellipse AddEllipse();

        Path AddPath();

        Text.Text AddText();

        Image AddImage();

        Group AddGroup();

        Table.Table AddTable();

        Grid.Grid AddGrid();

        List.List AddList();

        Rule AddRule();

        Shape.Shape AddShape();

        void Draw(IGraphics graphics);

        void Measure(IGraphics graphics);

        void DropLayout();

        PointF SiteToView(float x, float y);

        PointF SiteToView(PointF position);

        PointF ViewToSite(float x, float y);

        PointF ViewToSite(PointF position);
    }
}
