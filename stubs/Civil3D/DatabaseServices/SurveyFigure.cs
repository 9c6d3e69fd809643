// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.SurveyFigure (see stubs/Civil3D): a survey figure line (the
// parts only ask whether an object is one).
namespace Autodesk.Civil.DatabaseServices
{
    public class SurveyFigure : Entity
    {
    }
}
