// Stand-in for Revit's IUpdater, UpdaterId and ChangePriority (dynamic model update).
using System;

namespace Autodesk.Revit.DB
{
    public enum ChangePriority { Annotations, DetailComponents, FloorsRoofsStructuralWalls, FreeFormElements, GridsLevelsReferencePlanes, InteriorWalls, MEPAccessoriesFittingsSegmentsWires, MEPCalculations, MEPFixtures, MEPSystems, Views, FreeStandingComponents, DoorsOpeningsWindows, Structure, RoomsSpacesZones }

    public interface IUpdater
    {
        void Execute(UpdaterData data);
        UpdaterId GetUpdaterId();
        ChangePriority GetChangePriority();
        string GetUpdaterName();
        string GetAdditionalInformation();
    }

    public class UpdaterId
    {
        public UpdaterId(AddInId addInId, Guid updaterGuid) { AddInId = addInId; UpdaterGuid = updaterGuid; }
        public AddInId AddInId { get; private set; }
        public Guid GetGUID() { return UpdaterGuid; }
        public Guid UpdaterGuid { get; private set; }
    }
}
