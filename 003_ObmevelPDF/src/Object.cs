/*
 * Base for numbered PDF objects: each carries an object id, a generation number, an optional value
 * atom and its own dictionary. Write emits the object in indirect form, the id and generation
 * followed by obj, then the body, then endobj, each on its own line, so id 5 with generation 0
 * starts with 5 0 obj. Subclasses change the output by overriding WriteStart, WriteBody or
 * WriteEnd.
 */
using System;

namespace Obmevel.PDF
{
    public class Object : Atoms.Atom
    {
        protected Document _document;
        protected int _id;
        protected int _generationId;
        protected Atoms.Atom _value;
        protected Atoms.Dictionary _dictionary;

        /// <summary>
        /// This form leaves the document null and both ids 0 until they are set through the
        /// properties.
        /// </summary>
        public Object() : this(null, 0, 0, null)
        {
        }

        public Object(Document document, int id, int generationId)
            : this(document, id, generationId, null)
        {
        }

        public Object(Document document, int id, int generationId, Atoms.Atom value)
        {
            _document = document;
            _id = id;
            _generationId = generationId;
            _value = value;
            _dictionary = new Atoms.Dictionary();
        }

        public Document Document
        {
            set { _document = value; }
            get { return _document; }
        }

        public int Id
        {
            set { _id = value; }
            get { return _id; }
        }

        public int GenerationId
        {
            set { _generationId = value; }
            get { return _generationId; }
        }

        public Atoms.Atom Value
        {
            set { _value = value; }
            get { return _value; }
        }

        public Atoms.Dictionary Dictionary
        {
            get { return _dictionary; }
        }

        /// <summary>
        /// Empty hooks that subclasses may override.
        /// </summary>
        public virtual void AddNotify() { }

        public virtual void RemoveNotify() { }

        public override void Write(Writer writer)
        {
            WriteStart(writer);
            WriteBody(writer);
            WriteEnd(writer);
        }

        protected virtual void WriteStart(Writer writer)
        {
            writer.Write(_id);
            writer.Write(" ");
            writer.Write(_generationId);
            writer.Write(" obj");
            writer.Write(Obmevel.Utils.Constants.NewLineByte);
        }

        protected virtual void WriteBody(Writer writer)
        {
            // With no value only the start and end lines are written, leaving an empty body.
            if (_value != null) _value.Write(writer);
        }

        protected virtual void WriteEnd(Writer writer)
        {
            writer.Write(Obmevel.Utils.Constants.NewLineByte);
            writer.Write("endobj");
            writer.Write(Obmevel.Utils.Constants.NewLineByte);
        }
    }
}
