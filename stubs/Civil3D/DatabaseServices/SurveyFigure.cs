// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.SurveyFigure (see stubs/Civil3D): a survey figure line, a kind of
// feature line.
namespace Autodesk.Civil.DatabaseServices
{
    public class SurveyFigure : FeatureLine
    {
    }
}
