/*
 * Stores a font as plain read/write properties, family name, size, style and color name, in a form
 * that serializers can handle. FromFont copies these four values out of a Font and a Color.
 * FromSerializableFont builds a new Font from the family, size and style only, so the caller must
 * turn ColorName back into a Color. A Size of zero or less makes the Font constructor throw
 * ArgumentException.
 */
using System;
using System.Drawing;
using System.Xml.Serialization;

namespace TelviMex.Basic.DTO.Settings
{
    [Serializable]
    public class SerializableFont
    {
        private string _familyName;
        private float _size;
        private FontStyle _style;
        private string _colorName;

        public string FamilyName
        {
            get { return _familyName; }
            set { _familyName = value; }
        }

        public float Size
        {
            get { return _size; }
            set { _size = value; }
        }

        public FontStyle Style
        {
            get { return _style; }
            set { _style = value; }
        }

        public string ColorName
        {
            get { return _colorName; }
            set { _colorName = value; }
        }

        public static SerializableFont FromFont(Font f, Color c)
        {
            return new SerializableFont
            {
                FamilyName = f.FontFamily.Name,
                Size = f.Size,
                Style = f.Style,
                ColorName = c.Name
            };
        }

        public Font FromSerializableFont()
        {
            return new Font(FamilyName, Size, Style);
        }
    }
}
