/*
 * Holds a FieldContent array as a command response; Fields stays null until set.
 */
namespace ALBEVO.HardwareDevices
{
	internal class GetPublicFieldsResponse : IlvCommandResponse{
		private FieldContent[] m_fields;

		public FieldContent[] Fields{ 
			get{ return m_fields;}
			set {m_fields = value;}
		}
	}
}
