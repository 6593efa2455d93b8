using AWEClientLibrary.WorldModel;
using AWEClientLibrary.Types;

namespace GPSMissionWM5PPC
{
	/// <summary>
	/// This class generates a nice name for every world object that's to be shown in a
	/// playground bar.
	/// </summary>
	public class NiceNamer
	{
		string headline;
		public string Headline
		{
			get { return headline; }
		}

		string subline;
		public string Subline
		{
			get { return subline; }
		}

		ILocatable target;

		/// <summary>
		/// Creates a nice name.
		/// </summary>
		/// <param name="locatable">A world object for which a description is to be generated.</param>
		public NiceNamer(ILocatable locatable)
		{
			target = locatable;

			if(locatable == null)
			{
				SetBothLines("---", "no selection");
				return;
			}
			else if(locatable.GetTypeInfo() == ILocatable.LocatableType.WorldObject) // the object is some arbitrary world object
			{
				WorldObject worldObject = (WorldObject) locatable;


        if(worldObject.GetItemType().HasType(TypeSystem.GetWOType("QUESTENTRY")))
          SetHeadlineAsName("Mission entry point.");

        else if(worldObject.GetItemType().HasType(TypeSystem.GetWOType(TypeSystem.GOLD_ID)))  // a gold heap
					SetHeadlineAsName("A heap of gold.");
				
        else if(worldObject.GetItemType().HasType(TypeSystem.GetWOType("PC")))	// a player
					SetHeadlineAsName("Another player.");

        else if(worldObject.GetItemType().HasType(TypeSystem.GetWOType("PHOTOTASK")))	// a photo task
					SetBothLines("Photo spot", "Take a photo here.");    
        
        else	// some other wo
					SetHeadlineAsName(worldObject.GetItemType().ToString());
        
			}

			// Quest messages and airnotes are also cast to MessageModel here, so
			// they must be MessageModel instances.
			if(locatable.GetTypeInfo() == ILocatable.LocatableType.Message ||
				 locatable.GetTypeInfo() == ILocatable.LocatableType.QuestMessage ||
				 locatable.GetTypeInfo() == ILocatable.LocatableType.Airnote ) // the world object is a waymark or a checkpoint
			{
				MessageModel messageModel = (MessageModel) locatable;
        
				// checkpoint symbols
				if(messageModel.Type == MessageModel.MessageType.RIDDLE_LOC) {
					SetBothLines("Checkpoint", "");
          return;
        }
        
				// waymark symbols
				if(messageModel.Type == MessageModel.MessageType.WAYMARKER) {
          SetBothLines("Waymark", "");
          return;
        }
			}		
		}

		/// <summary>
		/// Sets the name and the subline to the values given in the parameters.
		/// </summary>
		/// <param name="subline">what goes into the second line</param>
		private void SetHeadlineAsName(string subline)
		{
			if(target.GetNiceName() != null && target.GetNiceName() != "")
			{
				headline = target.GetNiceName();
				this.subline = subline;

				if(target.GetNiceName().Length > 10)
				{
					headline = target.GetNiceName().Substring(0,10)+ "...";
				}
			}
			else
			{
				headline = subline;
				this.subline = "";
			}
		}

		/// <summary>
		/// Sets the field headline and subline.
		/// </summary>
		/// <param name="headline">what goes into the first line</param>
		/// <param name="subline">what goes into the second line</param>
		private void SetBothLines(string headline, string subline)
		{
			this.headline = headline;
			this.subline = subline;
		}
	}
}
