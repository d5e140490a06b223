using System.Threading.Tasks;

namespace Models
{
    /// <summary>
    /// Class for the Task Template
    /// </summary>
    public class TaskTemplateBase
    {
        /// <summary>
        /// indetifier of the task template
        /// </summary>
        public int Id { get; set; }
        /// <summary>
        /// description of the task template
        /// </summary>
        public string Description { get; set; }
    }

    /// <summary>
    /// Class for the Task Template items
    /// </summary>
    public class TaskTemplateItem : TaskTemplateBase
    {
        /// <summary>
        /// identifier of the task template
        /// </summary>
        public int TemplateId { get; set; }
        /// <summary>
        /// sort of the task template item
        /// </summary>
        public int Sort { get; set; }
    }
}
