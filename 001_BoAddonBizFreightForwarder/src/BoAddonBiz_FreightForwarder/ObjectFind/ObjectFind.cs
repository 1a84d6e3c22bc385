/*
 * Holds an object's code and name together with its lines collection. Assigning ObjectCode also
 * stamps the code onto the collection as ObjectType, so the two stay in step. GetObjectFindLine
 * scans the lines for one that matches both a table name and a field.
 */
namespace BoAddonBiz_FreightForwarder.ObjectFind
{
    class ObjectFind
    {
        private string _ObjectCode;
        private string _ObjectName;
        private ObjectFindLines _Lines;
        public string ObjectCode
        {
            get
            {
                return _ObjectCode;
            }
            set
            {
                _ObjectCode=value;
                // _Lines is created in the constructor, so it is never null when this setter runs.
                _Lines.ObjectType = _ObjectCode;
            }
        }
        public string ObjectName
        {
            get
            {
                return _ObjectName;
            }
            set
            {
                _ObjectName = value;
            }
        }
        public ObjectFindLines Lines
        {
            get
            {
                return _Lines;
            }
        }
        public ObjectFind()
        {
            _Lines = new ObjectFindLines();
        }

        /// <summary>
        /// A linear scan that returns the first line matching both names with case-sensitive string
        /// equality. It returns null when nothing matches, so callers must check the result.
        /// </summary>
        public ObjectFindLine GetObjectFindLine(string TableName,string Field)
        {
            foreach(ObjectFindLine objectFindLine in this.Lines)
            {
                if (objectFindLine.TableName == TableName && objectFindLine.Field == Field)
                    return objectFindLine;
            }
            return null;
        }
    }
}
