namespace BelviRen.Autodesk.Civil.Runtime
{

    /*
     * THE ORDER AND VALUES OF THESE ENUMERATIONS ARE
     * CURRENTLY USED ELSEWHERE -- THAT IS, IN C3D'S CRT
     * DO NOT CHANGE THE ORDER OR VALUES OF THESE ENUMS
     */

    /// <summary>
    /// Access mode of a parameter
    /// </summary>
    public enum ParamAccessType
    {
        /// <summary>
        /// None; not allowed on parameters
        /// </summary>
        None,
        
        /// <summary>
        /// Input
        /// </summary>
        Input, 

        /// <summary>
        /// Output
        /// </summary>
        Output, 

        /// <summary>
        /// Input and output
        /// </summary>
        InputAndOutput
    }

    /// <summary>
    /// special type of target to which to resolve the entity
    /// </summary>
    public enum ParamLogicalNameType
    {
        /// <summary>
        /// None; not allowed on parameters
        /// </summary>
        None,

        /// <summary>
        /// DTM
        /// </summary>
        Surface, 

        /// <summary>
        /// Alignment
        /// </summary>
        Alignment, 

        /// <summary>
        /// Profile
        /// </summary>
        Profile, 

        /// <summary>
        /// Offset target
        /// </summary>
        OffsetTarget, 

        /// <summary>
        /// Elevation target
        /// </summary>
        ElevationTarget, 

        /// <summary>
        /// Offset target pipe
        /// </summary>
        OffsetTargetPipe, 

        /// <summary>
        /// Elevation target pipe
        /// </summary>
        ElevationTargetPipe
    }

}
