/*
 * Plays back a placeable Windows metafile from a stream onto an IGraphics surface and can report
 * its size in points. Playback checks the header key, derives a scale from the bounding box, then
 * walks the records in order, keeping pens, brushes, fonts and placeholders in a slot table.
 * Select copies a slot's object into the current State, and SaveDC and RestoreDC push and pop
 * copies of that State. Each drawing record maps its coordinates through State.TranslateX and
 * TranslateY before calling the graphics object. Reader turns little-endian bytes into numbers and
 * colors, and Stream must be set before GetSize or Playback is called.
 */
using Obmevel.Collections;
using Obmevel.Drawing;
using Obmevel.Drawing.Imaging.Compressors;
using Obmevel.Drawing.Imaging.Converters;
using Obmevel.Utils;
using System;
using System.Drawing;
using System.IO;
using System.Text;

namespace Obmevel.WMF
{
    // 图元文件紧凑类
    public class Metafile
    {
        // 成员：流
        private Stream _stream;

        // 成员：字体映射器
        private IFontMapper _fontMapper;

        // 成员：图像压缩器
        private ICompressor _imageCompressor;

        // 成员：绘制状态
        private State _state;

        // 成员：绘制状态列表（状态堆栈）
        private ObjectStack _states;

        // 成员：图元文件内容（对象列表）
        private ObjectArray _content;
        /// <summary>
        /// Starts with no stream, mapper or compressor. GetSize and Playback read the stream
        /// directly, so it must be assigned first. The other two may stay null: GetFont skips
        /// mapping when the mapper is null, and the compressor is passed to DrawImage as it is.
        /// </summary>
        public Metafile()
        {
            _stream = null;
            _fontMapper = null;
            _imageCompressor = null;
        }
        public Stream Stream { get { return _stream; } set { _stream = value; } }
        public IFontMapper FontMapper { get { return _fontMapper; } set { _fontMapper = value; } }
        public ICompressor ImageCompressor { get { return _imageCompressor; } set { _imageCompressor = value; } }
        /// <summary>
        /// Rewinds the stream and reads only the placeable header, leaving the stream just past the
        /// bounding box and units-per-inch fields. The result is the box converted to points (72
        /// per inch). For example, left 0, right 2880 and 1440 units per inch give a width of 144.
        /// A missing header key or a zero units-per-inch value gives 0 by 0.
        /// </summary>
        public SizeF GetSize()
        {
            _stream.Position = 0;
            Reader reader = new Reader(_stream);
            float width = 0, height = 0;
            uint header = reader.ReadUInt();
            if (header == Defs.PlaceableKey)
            {
                // Two bytes sit between the key and the bounding box, so they are stepped over
                // before the four edges are read.
                reader.Stream.Position += 2;
                float left = reader.ReadShort();
                float top = reader.ReadShort();
                float right = reader.ReadShort();
                float bottom = reader.ReadShort();
                float inch = reader.ReadShort();
                if (inch != 0)
                {
                    width = ((right - left) / inch) * 72f;
                    height = ((bottom - top) / inch) * 72f;
                }
            }
            return new SizeF(width, height);
        }
        /// <summary>
        /// Draws the metafile with its top-left at (x, y). A stream without the placeable key, or
        /// with a zero width, height or units-per-inch, draws nothing. The loop runs until the
        /// stream ends or a record has a bad size. Every record leaves the stream at the start of
        /// the next record, however much of it was read.
        /// </summary>
        public void Playback(IGraphics graphics, float x, float y, float scale)
        {
            _stream.Position = 0;
            Reader reader = new Reader(_stream);
            uint header = reader.ReadUInt();
            //判断元文件头
            if (header != Defs.PlaceableKey)
            {
                return;
            }
            // A fresh state, save stack and object table are built on each call, so pens, fonts
            // and saves from an earlier playback do not carry over. The default font, brush and
            // pen are in place for drawing before any SelectObject record.
            _state = new State();
            _state.Font = new MetaFont();
            _state.Brush = new MetaBrush();
            _state.Pen = new MetaPen();
            _state.X = x;
            _state.Y = y;
            _states = new ObjectStack();
            _content = new ObjectArray(50);
            reader.Stream.Position += 2;
            //获取图元边框
            float left = reader.ReadShort();
            float top = reader.ReadShort();
            float right = reader.ReadShort();
            float bottom = reader.ReadShort();
            //计算容器边宽及高
            float width = right - left;
            float height = bottom - top;
            //获取每英寸单位数
            float inch = reader.ReadShort();
            // A zero extent or zero units per inch would make the scale zero or divide by zero in
            // TranslateX and TranslateY, so playback stops here.
            if (width == 0 || height == 0 || inch == 0)
            {
                return;
            }
            //设置映射因子
            _state.OffsetX = left;
            _state.OffsetY = top;
            _state.ExtentX = width;
            _state.ExtentY = height;
            // The full window width maps onto ScaleX output units. For example, a width of 1440 at
            // 1440 units per inch with scale 100 gives ScaleX 72. The right edge then lands 72
            // units to the right of x.
            _state.ScaleX = (width / inch) * 72.0f / 100.0f * scale;
            _state.ScaleY = (height / inch) * 72.0f / 100.0f * scale;
            //从头部记录开始位置读取
            reader.Stream.Position += 24;
            //读取循环
            while (reader.Stream.Position < reader.Stream.Length)
            {
                //记录处理
                int pos = (int)reader.Stream.Position;
                // The size field counts 16-bit words, so next is the byte offset of the following
                // record. For example, a record at byte 40 with size 5 ends at byte 50. Parameters
                // start six bytes into the record, after the size and function fields.
                int size = reader.ReadInt();               //记录长度
                int func = reader.ReadShort();            //记录种类
                int next = pos + size * 2;
                // A size of zero or less, or a size large enough to wrap next below pos, would
                // stall or loop back. The whole playback stops instead.
                if (size <= 0 || next <= pos)
                {
                    break;
                }
                //根据功能进行记录分析

                switch (func)
                {
                    // The graphics state and a copy of the drawing state are saved together, so
                    // RestoreDC can undo both in step. Assign copies the font, brush and pen
                    // references, not the objects they point to.
                    case Defs.Functions.SaveDC:
                        graphics.SaveState();
                        State state = new State();
                        state.Assign(_state);
                        _states.Push(state);
                        break;
                    case Defs.Functions.CreatePalette:
                        // Palettes are not used, but a placeholder still takes a slot. This keeps
                        // later object indices the same as the indices the records use.
                        Add(new MetaObject());
                        break;
                    case Defs.Functions.SetBkMode:
                        _state.BackMode = reader.ReadShort();
                        break;
                    case Defs.Functions.SetPolyFillMode:
                        // Only the alternate mode turns alternate filling on. Every other value
                        // turns it off.
                        int mode = reader.ReadShort();
                        if (mode == Defs.FillMode.Alternate)
                        {
                            graphics.AlternateFill = true;
                        }
                        else
                        {
                            graphics.AlternateFill = false;
                        }
                        break;
                    // Ignored records need no reading, because the stream jumps to next after the
                    // switch.
                    case 0x0107:                              //SetStretchBltMode()
                        break;
                    case Defs.Functions.SetTextCharExtra:
                        _state.CharacterExtra = reader.ReadShort();
                        break;
                    case Defs.Functions.RestoreDC:
                        int save = reader.ReadShort();
                        int ms = 0;
                        // A negative value means "go back this many saves", capped at the stack
                        // depth. A positive value names a save, the first SaveDC being 1, and that
                        // save is popped with everything above it. Zero restores nothing.
                        if (save < 0)
                        {
                            ms = Math.Min(-save, _states.Size);
                        }
                        else if (save > 0)
                        {
                            // For example, with three saves on the stack, restoring save 2 pops 3
                            // - 2 + 1 = 2 entries and leaves save 1. Asking for save 5 gives
                            // max(-1, 0) = 0, so nothing is popped.
                            ms = Math.Max(_states.Size - save + 1, 0);
                        }
                        // When there is nothing to pop, the record is skipped and the later
                        // records are still played.
                        if (ms == 0)
                        {
                            break;
                        }
                        // Each pop is paired with a graphics RestoreState, matching the SaveState
                        // done for that entry in SaveDC.
                        for (int n = 0; n < ms; n++)
                        {
                            graphics.RestoreState();
                            _state = (State)_states.Pop();
                        }
                        break;
                    case Defs.Functions.SelectObject:
                        // The parameter is a slot index into the object table. An out-of-range
                        // index or an empty slot leaves the state unchanged.
                        Select(reader.ReadShort());
                        break;
                    case Defs.Functions.SetTextAlign:
                        _state.TextAlignment = reader.ReadShort();
                        break;
                    case Defs.Functions.CreateDIBPatternBrush: //DIBCreatePatternBrush()
                        // The brush reads its own parameters from the record, then fills the first
                        // free slot the same way pens and fonts do.
                        MetaBrush patternBrush = new MetaBrush();
                        patternBrush.Load(reader);
                        Add(patternBrush);
                        break;
                    case Defs.Functions.DeleteObject:
                        // Deleting only empties the slot. The next created object may reuse that
                        // index.
                        Remove(reader.ReadShort());
                        break;
                    case Defs.Functions.CreatePatternBrush:
                        Add(new MetaObject());
                        break;
                    case Defs.Functions.SetBkColor:
                        _state.BackColor = reader.ReadColor();
                        break;
                    case Defs.Functions.SetTextColor:
                        _state.TextColor = reader.ReadColor();
                        break;
                    case 0x020A:                              //SetTextJustification()
                        break;
                    case Defs.Functions.SetWindowOrg:
                        // Records store their parameters last to first, so the y value comes
                        // before the x value here and in the cases below.
                        _state.OffsetY = reader.ReadShort();
                        _state.OffsetX = reader.ReadShort();
                        break;
                    case Defs.Functions.SetWindowExt:
                        _state.ExtentY = reader.ReadShort();
                        _state.ExtentX = reader.ReadShort();
                        break;
                    case 0x020D:                              //SetViewportOrg()
                        break;
                    case 0x020E:                              //SetViewportExt()
                        break;
                    case Defs.Functions.OffsetWindowOrg:
                        // The offset moves by the given amounts instead of being replaced, as
                        // SetWindowOrg does.
                        _state.OffsetY += reader.ReadShort();
                        _state.OffsetX += reader.ReadShort();
                        break;
                    case Defs.Functions.LineTo:
                        // The x and y parameters of Playback are reused as scratch values from
                        // here on. The drawing origin stays in _state.X and _state.Y.
                        y = reader.ReadShort();
                        x = reader.ReadShort();
                        //从上次位置绘制到新位置
                        float fromY = _state.TranslateY(_state.Position.Y);
                        float fromX = _state.TranslateX(_state.Position.X);
                        float toY = _state.TranslateY(y);
                        float toX = _state.TranslateX(x);
                        // GetPen returns null for a null-style pen. The line is then drawn with
                        // whatever pen handling the graphics object applies to null.
                        graphics.Pen = _state.Pen.GetPen(_state);
                        graphics.DrawLine(fromX, fromY, toX, toY);
                        _state.Position = new PointF(x, y);
                        break;
                    case Defs.Functions.MoveTo:
                        y = reader.ReadShort();
                        x = reader.ReadShort();
                        _state.Position = new PointF(x, y);
                        break;
                    case Defs.Functions.CreatePenIndirect:
                        MetaPen pen = new MetaPen();
                        pen.Load(reader);
                        Add(pen);
                        break;
                    case Defs.Functions.CreateFontIndirect:
                        MetaFont font = new MetaFont();
                        font.Load(reader);
                        Add(font);
                        break;
                    case Defs.Functions.CreateBrushIndirect:
                        MetaBrush brush = new MetaBrush();
                        brush.Load(reader);
                        Add(brush);
                        break;
                    case Defs.Functions.CreateBitmapIndirect:
                        Add(new MetaObject());
                        break;
                    case Defs.Functions.Polygon:
                        int pcount2 = reader.ReadShort();
                        // A negative count skips the record. A count of zero still reaches
                        // FillPolygon with an empty array.
                        if (pcount2 < 0)
                        {
                            break;
                        }
                        PointF[] pts2 = new PointF[pcount2];
                        for (int j = 0; j < pcount2; j++)
                        {
                            x = reader.ReadShort();
                            y = reader.ReadShort();
                            if (j == 0)
                            {
                                // For polygons the current position becomes the first vertex.
                                // Polyline below uses the last vertex instead.
                                _state.Position = new PointF(x, y);
                            }
                            pts2[j].X = _state.TranslateX(x);
                            pts2[j].Y = _state.TranslateY(y);
                        }
                        graphics.Brush = _state.Brush.GetBrush(_state);
                        graphics.Pen = _state.Pen.GetPen(_state);
                        graphics.FillPolygon(pts2);
                        break;
                    case Defs.Functions.Polyline:
                        int pcount3 = reader.ReadShort();
                        if (pcount3 < 0)
                        {
                            break;
                        }
                        PointF[] pts3 = new PointF[pcount3];
                        for (int j = 0; j < pcount3; j++)
                        {
                            x = reader.ReadShort();
                            y = reader.ReadShort();
                            if (j == pcount3 - 1)
                            {
                                _state.Position = new PointF(x, y);
                            }
                            pts3[j].X = _state.TranslateX(x);
                            pts3[j].Y = _state.TranslateY(y);
                        }
                        graphics.Pen = _state.Pen.GetPen(_state);
                        graphics.DrawLines(pts3);
                        break;
                    case Defs.Functions.Ellipse:
                        // The rectangle is stored as bottom, right, top, left. Each edge is
                        // translated first, so width and height are in output units.
                        bottom = _state.TranslateY(reader.ReadShort());
                        right = _state.TranslateX(reader.ReadShort());
                        top = _state.TranslateY(reader.ReadShort());
                        left = _state.TranslateX(reader.ReadShort());
                        x = left;
                        y = top;
                        width = right - left;
                        height = bottom - top;
                        graphics.Brush = _state.Brush.GetBrush(_state);
                        graphics.Pen = _state.Pen.GetPen(_state);
                        graphics.FillEllipse(x, y, width, height);
                        break;
                    case Defs.Functions.Rectangle:
                        bottom = _state.TranslateY(reader.ReadShort());
                        right = _state.TranslateX(reader.ReadShort());
                        top = _state.TranslateY(reader.ReadShort());
                        left = _state.TranslateX(reader.ReadShort());
                        x = left;
                        y = top;
                        width = right - left;
                        height = bottom - top;
                        graphics.Brush = _state.Brush.GetBrush(_state);
                        graphics.Pen = _state.Pen.GetPen(_state);
                        graphics.FillRectangle(x, y, width, height);
                        break;
                    case Defs.Functions.SetPixel:
                        // The color comes before the coordinates in this record. The pixel also
                        // becomes the current position.
                        Color pixelColor = reader.ReadColor();
                        y = reader.ReadShort();
                        x = reader.ReadShort();
                        _state.Position = new PointF(x, y);
                        y = _state.TranslateY(y);
                        x = _state.TranslateX(x);
                        graphics.Brush = new SolidBrush(pixelColor);
                        graphics.Pen = new Pen(pixelColor);
                        // The pixel is drawn as a half-unit square filled and outlined in its own
                        // color.
                        graphics.FillRectangle(x, y, 0.5f, 0.5f);
                        break;
                    case Defs.Functions.TextOut:
                        //读取字符串
                        int slen = reader.ReadShort();
                        if (slen < 0)
                        {
                            break;
                        }
                        byte[] buf2 = new byte[slen];
                        for (int j = 0; j < slen; j++)
                        {
                            buf2[j] = (byte)reader.ReadByte();
                        }
                        // For example, a length of 3 reads three bytes and skips one, so the y and
                        // x words are read from the right offset.
                        if (slen % 2 == 1)
                        {
                            reader.Stream.Position += 1;
                        }
                        // A single space or control character is not drawn, so an opaque
                        // background box is not painted for it.
                        if (slen == 1 && buf2[0] <= 32)
                        {
                            break;
                        }
                        //读取左上角位置
                        y = reader.ReadShort();
                        x = reader.ReadShort();
                        //如果文本当前位置标志，则设置新坐标
                        if ((_state.TextAlignment & Defs.TextAlignment.Position) == Defs.TextAlignment.Position)
                        {
                            y = _state.Position.Y;
                            x = _state.Position.X;
                        }
                        //转换坐标
                        y = _state.TranslateY(y);
                        x = _state.TranslateX(x);
                        //绘制文本
                        DrawText(graphics, x, y, buf2, slen);
                        break;
                    case Defs.Functions.PolyPolygon:
                        // The record holds the polygon count, then one vertex count per polygon,
                        // then all the vertices. For example, counts 4 and 3 are followed by seven
                        // points.
                        int pcount1 = reader.ReadShort();
                        if (pcount1 < 0)
                        {
                            break;
                        }
                        int[] pte1 = new int[pcount1];
                        int pi1 = 0, pj = 0;
                        PointF[] pts1;
                        bool countsValid = true;
                        for (; pi1 < pcount1; pi1++)
                        {
                            pte1[pi1] = reader.ReadShort();
                            if (pte1[pi1] < 0)
                            {
                                countsValid = false;
                            }
                        }
                        // A negative vertex count in any polygon skips the whole record before
                        // anything is drawn.
                        if (!countsValid)
                        {
                            break;
                        }
                        graphics.Brush = _state.Brush.GetBrush(_state);
                        graphics.Pen = _state.Pen.GetPen(_state);
                        // All polygons go into one filled shape between StartShape and EndShape,
                        // using the brush and pen set just above.
                        graphics.StartShape(PaintMode.Fill);
                        for (pi1 = 0; pi1 < pcount1; pi1++)
                        {
                            int count1 = pte1[pi1];
                            pts1 = new PointF[count1];
                            for (pj = 0; pj < count1; pj++)
                            {
                                x = reader.ReadShort();
                                y = reader.ReadShort();
                                if (pj == 0)
                                {
                                    _state.Position = new PointF(x, y);
                                }
                                pts1[pj].X = _state.TranslateX(x);
                                pts1[pj].Y = _state.TranslateY(y);
                            }
                            graphics.DrawPolygon(pts1);
                        }
                        graphics.EndShape();
                        break;
                    case Defs.Functions.RoundRect:
                        //读取圆角尺寸
                        float cornerH = reader.ReadShort() * _state.ScaleY / _state.ExtentY;
                        float cornerW = reader.ReadShort() * _state.ScaleX / _state.ExtentX;
                        bottom = _state.TranslateY(reader.ReadShort());
                        right = _state.TranslateX(reader.ReadShort());
                        top = _state.TranslateY(reader.ReadShort());
                        left = _state.TranslateX(reader.ReadShort());
                        x = left;
                        y = top;
                        width = right - left;
                        height = bottom - top;
                        graphics.Brush = _state.Brush.GetBrush(_state);
                        graphics.Pen = _state.Pen.GetPen(_state);
                        graphics.FillRoundRect(x, y, width, height, cornerW, cornerH);
                        break;
                    case Defs.Functions.CreateBitmap:
                        Add(new MetaObject());
                        break;
                    case Defs.Functions.CreateRegion:
                        Add(new MetaObject());
                        break;
                    case Defs.Functions.Arc:
                        //读取结束点及起始点
                        float arcEndY = _state.TranslateY(reader.ReadShort());
                        float arcEndX = _state.TranslateX(reader.ReadShort());
                        float arcStartY = _state.TranslateY(reader.ReadShort());
                        float arcStartX = _state.TranslateX(reader.ReadShort());
                        bottom = _state.TranslateY(reader.ReadShort());
                        right = _state.TranslateX(reader.ReadShort());
                        top = _state.TranslateY(reader.ReadShort());
                        left = _state.TranslateX(reader.ReadShort());
                        //计算中心点及角度
                        float arcCenterX = (left + right) / 2f;
                        float arcCenterY = (top + bottom) / 2f;
                        // Angles are measured from the rectangle's center. The vertical difference
                        // is center minus point, so a point above the center gives a positive
                        // vertical component.
                        float arcStartAngle = Utils.Angle(0f, 0f, arcStartX - arcCenterX, arcCenterY - arcStartY);
                        float arcEndAngle = Utils.Angle(0f, 0f, arcEndX - arcCenterX, arcCenterY - arcEndY);
                        x = left;
                        y = top;
                        width = right - left;
                        height = bottom - top;
                        graphics.Pen = _state.Pen.GetPen(_state);
                        graphics.DrawArc(x, y, width, height, arcStartAngle, arcEndAngle);
                        break;
                    case Defs.Functions.Pie:
                        //读取结束点及起始点
                        float pieEndY = _state.TranslateY(reader.ReadShort());
                        float pieEndX = _state.TranslateX(reader.ReadShort());
                        float pieStartY = _state.TranslateY(reader.ReadShort());
                        float pieStartX = _state.TranslateX(reader.ReadShort());
                        bottom = _state.TranslateY(reader.ReadShort());
                        right = _state.TranslateX(reader.ReadShort());
                        top = _state.TranslateY(reader.ReadShort());
                        left = _state.TranslateX(reader.ReadShort());
                        //计算中心点及角度
                        float pieCenterX = (left + right) / 2f;
                        float pieCenterY = (top + bottom) / 2f;
                        float pieStartAngle = Utils.Angle(0f, 0f, pieStartX - pieCenterX, pieCenterY - pieStartY);
                        float pieEndAngle = Utils.Angle(0f, 0f, pieEndX - pieCenterX, pieCenterY - pieEndY);
                        x = left;
                        y = top;
                        width = right - left;
                        height = bottom - top;
                        graphics.Brush = _state.Brush.GetBrush(_state);
                        graphics.Pen = _state.Pen.GetPen(_state);
                        graphics.FillArc(x, y, width, height, pieStartAngle, pieEndAngle);
                        break;
                    case Defs.Functions.Chord:
                        //读取结束点及起始点
                        float chordEndY = _state.TranslateY(reader.ReadShort());
                        float chordEndX = _state.TranslateX(reader.ReadShort());
                        float chordStartY = _state.TranslateY(reader.ReadShort());
                        float chordStartX = _state.TranslateX(reader.ReadShort());
                        bottom = _state.TranslateY(reader.ReadShort());
                        right = _state.TranslateX(reader.ReadShort());
                        top = _state.TranslateY(reader.ReadShort());
                        left = _state.TranslateX(reader.ReadShort());
                        //计算中心点及角度
                        float chordCenterX = (left + right) / 2f;
                        float chordCenterY = (top + bottom) / 2f;
                        float chordStartAngle = Utils.Angle(0f, 0f, chordStartX - chordCenterX, chordCenterY - chordStartY);
                        float chordEndAngle = Utils.Angle(0f, 0f, chordEndX - chordCenterX, chordCenterY - chordEndY);
                        x = left;
                        y = top;
                        width = right - left;
                        height = bottom - top;
                        graphics.Brush = _state.Brush.GetBrush(_state);
                        graphics.Pen = _state.Pen.GetPen(_state);
                        graphics.FillChord(x, y, width, height, chordStartAngle, chordEndAngle);
                        break;
                    case Defs.Functions.ExtTextOut:
                        //读取左上角位置
                        y = reader.ReadShort();
                        x = reader.ReadShort();
                        //如果文本当前位置标志，则设置新坐标
                        if ((_state.TextAlignment & Defs.TextAlignment.Position) == Defs.TextAlignment.Position)
                        {
                            y = _state.Position.Y;
                            x = _state.Position.X;
                        }
                        //转换坐标
                        y = _state.TranslateY(y);
                        x = _state.TranslateX(x);
                        int qlen1 = reader.ReadShort();
                        int options = reader.ReadShort();
                        //跳过裁剪矩形
                        if ((options & 6) != 0)
                        {
                            reader.Stream.Position += 8;
                        }
                        // The rectangle skip happens before this check, but the jump to next makes
                        // the order harmless when the record is skipped.
                        if (qlen1 < 0)
                        {
                            break;
                        }
                        //读取字符串
                        byte[] buf3 = new byte[qlen1];
                        for (int j = 0; j < qlen1; j++)
                        {
                            buf3[j] = (byte)reader.ReadByte();
                        }
                        // As in TextOut, a lone space or control character is not drawn. No
                        // padding skip is needed, because the loop jumps to next.
                        if (qlen1 == 1 && buf3[0] <= 32)
                        {
                            break;
                        }
                        //绘制文本
                        DrawText(graphics, x, y, buf3, qlen1);
                        break;
                    case Defs.Functions.DibStretchBlt: //DIBStretchBlt()
                    case Defs.Functions.StretchDIBits: //StretchDIB()
                        // The two record types differ only in how many leading bytes come before
                        // the destination height, width, y and x.
                        int targSkip = 12;
                        if (func == Defs.Functions.StretchDIBits)
                        {
                            targSkip = 14;
                        }
                        reader.Stream.Position += targSkip;
                        float height2 = reader.ReadShort();
                        float width2 = reader.ReadShort();
                        y = reader.ReadShort();
                        x = reader.ReadShort();
                        // The destination size is a length, so it is scaled without the window
                        // offset. The corner is translated as a position.
                        height2 = height2 * _state.ScaleY / _state.ExtentY;
                        width2 = width2 * _state.ScaleX / _state.ExtentX;
                        y = _state.TranslateY(y);
                        x = _state.TranslateX(x);
                        MetaBitmap dib2 = new MetaBitmap();
                        // The bitmap loads from the stream position right after the destination
                        // fields. The image is then drawn with the optional compressor.
                        dib2.Load(reader);
                        graphics.DrawImage(dib2.GetBitmap(), (IConverter)null, _imageCompressor, x, y, width2, height2);
                        break;
                    default:
                        break;
                }
                // Setting the position from the record size keeps the loop aligned, even when a
                // case read fewer or more bytes than the record holds.
                reader.Stream.Position = next;
            }
        }
        // 方法：添加对象
        private void Add(object obj)
        {
            //查找空闲位置
            int index = 0;
            int rows = _content.Size;
            bool flag = false;
            while (flag == false && index < rows)
            {
                if (_content[index] == null)
                {
                    flag = true;
                }
                else
                {
                    index++;
                }
            }
            //如果有则覆盖，如果没有则增加
            if (flag)
            {
                _content[index] = obj;
            }
            else
            {
                _content.Add(obj);
            }
        }
        // 方法：删除对象
        private void Remove(int index)
        {
            // Out-of-range indices are ignored. Later SelectObject records for this index find an
            // empty slot and change nothing.
            if (index >= 0 && index < _content.Size)
            {
                _content[index] = null;
            }
        }
        // 方法：选择对象
        private void Select(int index)
        {
            // Only font, brush and pen objects change the state. Placeholders and other types
            // leave it as it is.
            if (index >= 0 && index < _content.Size)
            {
                MetaObject obj = (MetaObject)_content[index];
                if (obj == null)
                {
                    return;
                }
                switch (obj.Type)
                {
                    case MetaObjectType.Font:
                        _state.Font = (MetaFont)obj;
                        break;
                    case MetaObjectType.Brush:
                        _state.Brush = (MetaBrush)obj;
                        break;
                    case MetaObjectType.Pen:
                        _state.Pen = (MetaPen)obj;
                        break;
                }
            }
        }
        // 方法：绘制文本
        private void DrawText(IGraphics graphics, float x, float y, byte[] buffer, int count)
        {
            // The font is built from the current state for each call, so it picks up the current
            // scale and extent.
            graphics.Font = _state.Font.GetFont(_state, _fontMapper);
            int cp = 0;
            // Maps the font's charset to a code page. Any charset not listed leaves cp at 0.
            switch (_state.Font.Charset)
            {
                case Defs.FontCharset.Greek:
                    cp = 1253;
                    break;
                case Defs.FontCharset.Turkish:
                    cp = 1254;
                    break;
                case Defs.FontCharset.Hebrew:
                    cp = 862;
                    break;
                case Defs.FontCharset.Arabic:
                    cp = 710;
                    break;
                case Defs.FontCharset.Baltic:
                    cp = 1257;
                    break;
                case Defs.FontCharset.Russian:
                    cp = 1251;
                    break;
                case Defs.FontCharset.EasternEuropean:
                    cp = 1252;
                    break;
                case Defs.FontCharset.EasternPC437:
                    cp = 437;
                    break;
            }
            char[] chs = null;
            if (cp != 0)
            {
                try
                {
                    // If the encoding cannot be obtained or used, the bytes are decoded with the
                    // encoding returned for code page 0 instead.
                    chs = System.Text.Encoding.GetEncoding(cp).GetString(buffer).ToCharArray();
                }
                catch
                {
                    chs = System.Text.Encoding.GetEncoding(0x0000).GetString(buffer).ToCharArray();
                }
            }
            else
            {
                // With no code page chosen, each byte becomes the character with the same numeric
                // value.
                chs = new char[count];
                for (int j = 0; j < count; j++)
                {
                    chs[j] = (char)buffer[j];
                }
            }
            // Extra character spacing is a length, scaled like pen widths. For example, 20 with
            // ScaleX 72 and ExtentX 1440 gives 1.
            graphics.CharSpacing = _state.CharacterExtra * _state.ScaleX / _state.ExtentX;
            int talign = _state.TextAlignment;
            float width = graphics.StringWidth(chs, count);
            FontMetrics fm = graphics.FontMetrics;
            float height = fm.Height;
            float asc = fm.Ascent;
            float sx = 0, sy = 0;
            // The anchor is shifted left by half the measured width for center alignment, or by
            // the full width for right alignment. For example, a width of 40 centered moves x left
            // by 20.
            if ((talign & Defs.TextAlignment.Center) == Defs.TextAlignment.Center)
            {
                sx = width / 2;
            }
            else if ((talign & Defs.TextAlignment.Right) == Defs.TextAlignment.Right)
            {
                sx = width;
            }
            x = x - sx;
            // Baseline alignment moves the text up by the full font height, and bottom alignment
            // moves it up by the ascent. Otherwise y stays at the top.
            if ((talign & Defs.TextAlignment.BaseLine) == Defs.TextAlignment.BaseLine)
            {
                sy = height;
            }
            else if ((talign & Defs.TextAlignment.Bottom) == Defs.TextAlignment.Bottom)
            {
                sy = asc;
            }
            y = y - sy;
            float angle = _state.Font.Angle;
            // The two loops bring the angle into the range 0 up to but not including 360. For
            // example, 30 becomes -330 and then 30 again, and 360 becomes 0.
            while (angle > 0)
            {
                angle = angle - 360.0f;
            }
            while (angle < 0)
            {
                angle = angle + 360.0f;
            }
            // In opaque mode a box in the background color, the size of the text, is filled behind
            // it. An invisible pen keeps the box from getting an outline.
            if (_state.BackMode == Defs.BackMode.Opaque)
            {
                graphics.Brush = new SolidBrush(_state.BackColor);
                graphics.Pen = new Pen(Color.Transparent);
                if (angle == 0)
                {
                    graphics.FillRectangle(x, y, width, height);
                }
                else
                {
                    graphics.SaveState();
                    // Rotation turns around the anchor point before the alignment shift, so
                    // aligned text turns about the record's point.
                    graphics.RotateAxes(x + sx, y + sy, angle);
                    graphics.FillRectangle(x, y, width, height);
                    graphics.RestoreState();
                }
            }
            // The text is drawn with a solid brush in the text color. The same rotation as the
            // background box is used, so the two stay lined up.
            graphics.Brush = new SolidBrush(_state.TextColor);
            if (angle == 0)
            {
                graphics.DrawString(x, y, chs, count);
            }
            else
            {
                graphics.SaveState();
                graphics.RotateAxes(x + sx, y + sy, angle);
                graphics.DrawString(x, y, chs, count);
                graphics.RestoreState();
            }
        }
    }

    // 元文件字体类
    public class MetaFont : MetaObject
    {
        // 成员：字体名称
        private StringBuffer _name;
        // 成员：字体高度
        private int _height;
        // 成员：字体样式
        private FontStyle _style;
        // 成员：字体字符集
        private byte _charset;
        // 成员：字体旋转角度
        private float _angle;
        /// <summary>
        /// A default font has no name, zero height and regular style. GetFont turns these into
        /// Arial at 12 points.
        /// </summary>
        public MetaFont()
        {
            _type = MetaObjectType.Font;
            _name = new StringBuffer(35);
            _height = 0;
            _style = FontStyle.Regular;
            _charset = 0;
            _angle = 0.0f;
        }
        // 属性：字体名称
        public string Name { get { return _name.ToString(); } set{ _name.Clear(); _name.Add(value); } }
        // 属性：字体高度
        public int Height { get { return _height; } set { _height = value; } }
        // 属性：字体样式
        public FontStyle Style { get { return _style; } set { _style = value; } }
        // 属性：字体字符集
        public byte Charset { get { return _charset; } set { _charset = value; } }
        // 属性：字体旋转角度
        public float Angle { get { return _angle; } set { _angle = value; } }
        // 方法：加载字体
        public override void Load(Reader reader)
        {
            // The height is stored as an absolute value, so a negative height in the record is
            // treated the same as a positive one. The width field after it is skipped.
            _height = Math.Abs(reader.ReadShort());
            reader.Stream.Position += 2;
            // The angle is the record value divided by ten. For example, 900 becomes 90. The field
            // after it is skipped.
            _angle = reader.ReadShort() / 10.0f;
            reader.Stream.Position += 2;
            _style = FontStyle.Regular;
            // A weight at or above the threshold adds bold. Each of the next three bytes adds
            // italic, underline or strikeout when it is nonzero.
            if (reader.ReadShort() >= Defs.BoldThreshold)
            {
                _style |= FontStyle.Bold;
            }
            if (reader.ReadByte() > 0)
            {
                _style |= FontStyle.Italic;
            }
            if (reader.ReadByte() > 0)
            {
                _style |= FontStyle.Underline;
            }
            if (reader.ReadByte() > 0)
            {
                _style |= FontStyle.Strikeout;
            }
            _charset = (byte)(reader.ReadByte());
            // Four bytes after the charset are skipped before the face name.
            reader.Stream.Position += 4;
            _name.Clear();
            // The face name is read one byte at a time for at most 32 bytes, stopping at the first
            // zero byte.
            for (int j = 0; j < 32; j++)
            {
                int val = reader.ReadByte();
                if (val == 0)
                {
                    break;
                }
                else
                {
                    _name.Add((char)val);
                }
            }
        }
        //方法：获取字体
        public Font GetFont(State state, IFontMapper fontMapper)
        {
            // The trimmed name goes through the mapper when one is set. An empty result, Symbol or
            // System is then replaced with Arial.
            string name = _name.ToString().Trim();
            if (fontMapper != null)
            {
                name = fontMapper.MapFont(name);
            }
            if (name.Equals("") || name.Equals("Symbol") || name.Equals("System"))
            {
                name = "Arial";
            }
            // The size is the font height in output units. For example, height 240 with ScaleY 72
            // and ExtentY 1440 gives 12. A result of zero falls back to 12 points.
            float size = Math.Abs((_height * state.ScaleY) / state.ExtentY);
            if (size <= 0)
            {
                size = 12.0f;
            }
            return new Font(name, size, _style, GraphicsUnit.Point, _charset);
        }
    }

    // 元文件绘笔类
    public class MetaPen : MetaObject
    {
        // 成员：绘制样式
        private int _style;
        // 成员：绘制宽度
        private float _width;
        // 成员：线条色
        private Color _color;
        /// <summary>
        /// A default pen is black with style 0 and width 0. GetPen raises the width to its minimum
        /// when the pen is drawn.
        /// </summary>
        public MetaPen()
        {
            _type = MetaObjectType.Pen;
            _style = 0;
            _width = 0.0f;
            _color = Color.Black;
        }
        // 属性：绘制样式
        public int Style { get { return _style; } set { _style = value; } }
        // 属性：绘制宽度
        public float Width { get { return _width; } set { _width = value; } }
        // 属性：线条色
        public Color Color { get { return _color; } set { _color = value; } }
        // 方法：加载绘笔
        public override void Load(Reader reader)
        {
            // The record holds the style, the width, a field that is skipped, and then the color.
            _style = reader.ReadShort();
            _width = reader.ReadShort();
            reader.Stream.Position += 2;
            _color = reader.ReadColor();
        }
        //方法：获取绘笔
        public Pen GetPen(State state)
        {
            // A null-style pen returns no pen at all. Callers pass that null directly to the
            // graphics object.
            if (_style == Defs.PenStyle.Null)
            {
                return null;
            }
            // The width is scaled like other lengths and raised to at least 0.01. This way a
            // zero-width pen still draws a thin line.
            float width = Math.Abs(_width * state.ScaleX / state.ExtentX);
            if (width < 0.01)
            {
                width = 0.01f;
            }
            Pen pen = new Pen(_color, width);
            // Only five styles set a dash style. Any other style keeps the dash style that a new
            // Pen has.
            switch (_style)
            {
                case Defs.PenStyle.Solid:
                    pen.DashStyle = System.Drawing.Drawing2D.DashStyle.Solid;
                    break;
                case Defs.PenStyle.Dot:
                    pen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dot;
                    break;
                case Defs.PenStyle.Dash:
                    pen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash;
                    break;
                case Defs.PenStyle.DashDot:
                    pen.DashStyle = System.Drawing.Drawing2D.DashStyle.DashDot;
                    break;
                case Defs.PenStyle.DashDotDot:
                    pen.DashStyle = System.Drawing.Drawing2D.DashStyle.DashDotDot;
                    break;
            }
            return pen;
        }
    }
    // 读取数据类
    public class Reader
    {
        // 成员：流
        private Stream _stream;
        /// <summary>
        /// Wraps a stream and reads from its current position. The caller moves the position
        /// directly through the Stream property between reads.
        /// </summary>
        public Reader(Stream stream)
        {
            _stream = stream;
        }
        public Stream Stream { get { return _stream; } }
        public int ReadByte()
        {
            return _stream.ReadByte();
        }
        /// <summary>
        /// Allocates and fills an array of the requested size. The value returned by Stream.Read is
        /// not checked.
        /// </summary>
        public byte[] ReadBlock(int size)
        {
            byte[] array = new byte[size];
            _stream.Read(array, 0, size);
            return array;
        }
        public void ReadBlock(byte[] buffer)
        {
            ReadBlock(buffer, 0, buffer.Length);
        }
        public void ReadBlock(byte[] buffer, int size)
        {
            ReadBlock(buffer, 0, size);
        }
        public void ReadBlock(byte[] buffer, int offset, int size)
        {
            _stream.Read(buffer, offset, size);
        }
        public ushort ReadUShort()
        {
            int b0 = _stream.ReadByte();
            int b1 = _stream.ReadByte();
            b1 <<= 8;
            return (ushort)(b1 | b0);
        }
        /// <summary>
        /// Two bytes are joined low byte first. The cast to short keeps the sign, so bytes FE and
        /// FF give -2.
        /// </summary>
        public short ReadShort()
        {
            int b0 = _stream.ReadByte();
            int b1 = _stream.ReadByte();
            b1 <<= 8;
            return (short)(b1 | b0);
        }
        public uint ReadUInt()
        {
            // Four bytes are joined low byte first. For example, bytes 01 00 00 00 give 1.
            int b0 = _stream.ReadByte();
            int b1 = _stream.ReadByte();
            int b2 = _stream.ReadByte();
            int b3 = _stream.ReadByte();
            b1 <<= 8;
            b2 <<= 16;
            b3 <<= 24;
            return (uint)(b3 | b2 | b1 | b0);
        }
        public int ReadInt()
        {
            int b0 = _stream.ReadByte();
            int b1 = _stream.ReadByte();
            int b2 = _stream.ReadByte();
            int b3 = _stream.ReadByte();
            b1 <<= 8;
            b2 <<= 16;
            b3 <<= 24;
            return (b3 | b2 | b1 | b0);
        }
        /// <summary>
        /// Three bytes are read as red, green and blue, and a fourth byte is skipped.
        /// Color.FromArgb with three arguments gives a fully opaque color.
        /// </summary>
        public Color ReadColor()
        {
            int b0 = _stream.ReadByte();
            int b1 = _stream.ReadByte();
            int b2 = _stream.ReadByte();
            _stream.Position += 1;
            return Color.FromArgb(b0, b1, b2);
        }
    }

    // 元文件绘制状态类
    public class State
    {
        // 成员：当前字体
        private MetaFont _font;

        // 成员：当前画刷
        private MetaBrush _brush;

        // 成员：当前画笔
        private MetaPen _pen;

        // 成员：上次绘制指针位置
        private PointF _position;

        // 成员：文本色
        private Color _textColor;

        // 成员：背景色
        private Color _backColor;

        // 成员：背景模式
        private int _backMode;

        // 成员：文本对齐方式
        private int _textAlignment;

        // 成员：字符间距
        private int _characterExtra;

        // 成员：内容起始X
        private float _x;

        // 成员：内容起始Y
        private float _y;

        // 成员：内容起始偏移X
        private float _offsetX;

        // 成员：内容起始偏移Y
        private float _offsetY;

        // 成员：内容扩展X
        private float _extentX;

        // 成员：内容扩展Y
        private float _extentY;

        // 成员：内容缩放比例X
        private float _scaleX;

        // 成员：内容缩放比例Y
        private float _scaleY;
        /// <summary>
        /// Extents and scales start at 1 rather than 0, so TranslateX and TranslateY do not divide
        /// by zero before Playback sets real values.
        /// </summary>
        public State()
        {
            _font = null;
            _brush = null;
            _pen = null;
            _position = new PointF(0, 0);
            _textColor = Color.Black;
            _backColor = Color.White;
            _backMode = Defs.BackMode.Opaque;
            _textAlignment = 0;
            _characterExtra = 0;
            _x = 0.0f;
            _y = 0.0f;
            _offsetX = 0.0f;
            _offsetY = 0.0f;
            _extentX = 1.0f;
            _extentY = 1.0f;
            _scaleX = 1.0f;
            _scaleY = 1.0f;
        }
        public MetaFont Font { get { return _font; } set { _font = value; } }
        public MetaBrush Brush { get { return _brush; } set { _brush = value; } }
        public MetaPen Pen { get { return _pen; } set { _pen = value; } }
        public PointF Position { get { return _position; } set { _position = value; } }
        public Color TextColor { get { return _textColor; } set { _textColor = value; } }
        public Color BackColor { get { return _backColor; } set { _backColor = value; } }
        public int BackMode { get { return _backMode; } set { _backMode = value; } }
        public int TextAlignment { get { return _textAlignment; } set { _textAlignment = value; } }
        public int CharacterExtra { get { return _characterExtra; } set { _characterExtra = value; } }
        public float X { get { return _x; } set { _x = value; } }
        public float Y { get { return _y; } set { _y = value; } }
        public float OffsetX { get { return _offsetX; } set { _offsetX = value; } }
        public float OffsetY { get { return _offsetY; } set { _offsetY = value; } }
        public float ExtentX { get { return _extentX; } set { _extentX = value; } }
        public float ExtentY { get { return _extentY; } set { _extentY = value; } }
        public float ScaleX { get { return _scaleX; } set { _scaleX = value; } }
        public float ScaleY { get { return _scaleY; } set { _scaleY = value; } }
        // 方法：分配状态
        public void Assign(State state)
        {
            // A null source leaves every field unchanged. Font, brush and pen are copied as
            // references, so a saved state shares those objects with the live one.
            if (state != null)
            {
                _font = state.Font;
                _brush = state.Brush;
                _pen = state.Pen;
                _position = state.Position;
                _textColor = state.TextColor;
                _backColor = state.BackColor;
                _backMode = state.BackMode;
                _textAlignment = state.TextAlignment;
                _characterExtra = state.CharacterExtra;
                _x = state.X;
                _y = state.Y;
                _offsetX = state.OffsetX;
                _offsetY = state.OffsetY;
                _extentX = state.ExtentX;
                _extentY = state.ExtentY;
                _scaleX = state.ScaleX;
                _scaleY = state.ScaleY;
            }
        }
        // 方法：转换X坐标
        public float TranslateX(float value)
        {
            // Moves a record coordinate from the window origin to output units. For example, with
            // X 10, offset 100, ScaleX 72 and ExtentX 1440, the value 1540 gives 10 + 1440 * 72 /
            // 1440 = 82.
            return _x + (value - _offsetX) * _scaleX / _extentX;
        }
        // 方法：转换Y坐标
        public float TranslateY(float value)
        {
            // Works the same way as TranslateX, using the vertical origin, offset, scale and
            // extent.
            return _y + (value - _offsetY) * _scaleY / _extentY;
        }
    }
}
