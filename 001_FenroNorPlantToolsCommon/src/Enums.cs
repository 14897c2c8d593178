using System;
using System.Runtime.InteropServices;

namespace FenroNor.PlantToolsCommon
{
    /// <summary>
    /// Shared error codes; None is zero and the rest number on from it in order, so inserting a
    /// member shifts all later values.
    /// </summary>
    public enum ErrorType
    {
        None = 0,
        AcadException,
        InvalidXmlFile,
        InvalidXPathExpression,
        XmlNodeNotFound,
        NoValidXmlNodeFound,
        ClassDefinitionNotFound,
        ClassDefinitionColumnNotFound, 
        /// <summary>
        /// Индикатор отсутствия данных в архиваторе
        /// </summary>
        BaseTableNotFound, 

        FailedToOpenDatabase, 
        DatabaseDoesNotExist,
        DatabaseAlreadyOpenedInExclusiveMode, 
        /// <summary>
        /// Ошибка записи данных в архиватор
        /// </summary>
        FailedToWriteDataInDatabase, 
        FailedToGenerateViewData,
        FileNotFound,
        InvalidProjectVersion,
        DrawingsSelectionNotSupported,
        /// <summary>
        /// Между двумя классами в 3D проекте не определен тип связи
        /// </summary>
        NoRelationshipTypeBetweenClasses,
        /// <summary>
        /// Между двумя классами в 3D проекте уже существует виртуальная связь указанного типа
        /// </summary>
        ACPRelationshipTypeAlreadyDefined,
        /// <summary>
        /// Между двумя классами в 3D проекте существует виртуальная связь указанного типа, который
        /// был удален с помощью "Виртуального ACP-архиватора"
        /// </summary>
        ACPRelationshipTypeDeleted,
        /// <summary>
        /// Между двумя указанными объектами уже существует связь указанного типа
        /// </summary>
        RelationshipAlreadyExists,
        ControlValveAlreadyOwnsAGraphicalActuator,
        ExternalReferenceWithSpecifiedNameAlreadyDefined,
        TagAlreadyInUse,
        TagValueNotAcceptableForPipeLineGroup,
        InvalidExpression,
    }

    /// <summary>
    /// Visible only inside this library.
    /// </summary>
    internal enum VariableType
    {
        PathVariable,
        String,
        Internal
    }

    public enum Language
    {
        /// <summary>
        /// English
        /// </summary>
        English,
        /// <summary>
        /// German
        /// </summary>
        German
    }

    public enum MessageFormStyle
    {
        /// <summary>
        /// Information - show with 'OK' button
        /// </summary>
        Info,
        /// <summary>
        /// Warning - show with 'OK' button
        /// </summary>
        Warning,
        /// <summary>
        /// Error - show with 'OK' button
        /// </summary>
        Error,

        /// <summary>
        /// Question - show with 'OK' and 'Cancel' buttons
        /// </summary>
        OkCancel,
        /// <summary>
        /// Question - show with 'Yes' and 'No' buttons
        /// </summary>
        YesNoQuestion,
        /// <summary>
        /// Question - show with 'Yes', 'No' and 'Cancel' buttons
        /// </summary>
        YesNoCancelQuestion,
    }

    /// <summary>
    /// Exposed to COM with a fixed GUID, so COM callers see these names and values; changing or
    /// reordering them affects those callers.
    /// </summary>
    [ComVisible(true)]
    [Guid("CA9326E1-627B-458b-B78E-98561D012D00")]
    public enum ProxySettingsType
    {
        /// <summary>
        /// Нет proxy-сервера
        /// </summary>
        None = 0,
        /// <summary>
        /// Proxy-сервер задается параметрами Internet Explorer
        /// </summary>
        IE,
        /// <summary>
        /// Proxy-сервер задается в ручную
        /// </summary>
        Custom
    }

    /// <summary>
    /// Values are single bits so that options can be combined, for example MatchCase |
    /// SearchAllFields gives 5, though the enum lacks the Flags attribute.
    /// </summary>
    public enum FindOption
    {
        MatchCase = 1,
        UsingWildcards = 2,
        SearchAllFields = 4,
    }

    /// <summary>
    /// Варианты для запроса данных из сети
    /// </summary>
    public enum AcquisitionMode
    {
        /// <summary>
        /// Обновление данных не выполняется
        /// </summary>
        None,
        /// <summary>
        /// Получение данных 
        /// </summary>
        Acquire,
        /// <summary>
        /// Обновление данных с перезаписью файлов на компьютере из сети
        /// </summary>
        Override,
    }

    /// <summary>
    /// Sets of buttons a generic dialog can show; None means no buttons.
    /// </summary>
    public enum GenericDialogButtons
    {
        YesNo,
        YesNoCancel,
        OKCancel,
        OK,
        Close,
        Cancel,
        None
    }
    /// <summary>
    /// Icon a generic dialog can show; None means no icon.
    /// </summary>
    public enum GenericDialogIcons
    {
        Information,
        Question,
        Warning,
        Error,
        Exception,
        None
    }

    /// <summary>
    /// The two project kinds the tools work with: schematic or 3D.
    /// </summary>
    public enum PlantType
    {
        PID,
        Plant3D
    }

    public enum FilterType
    {
        Net,
        AcPnP
    }

    /// <summary>
    /// Members are named for AutoCAD releases and numbered in release order from zero.
    /// </summary>
    public enum AutoCADVersion
    {
        v2009,
        v2010,
        v2011,
        v2012,
        v2013,
        v2014,
        v2015,
        v2016,
        v2017,
        v2018,
        v2019,
        v2020,
    }
}

namespace FenroNor.UIElements
{
    /// <summary>
    /// Тип узла проводника
    /// </summary>
    public enum TreeNodeExplorerType
    {
        /// <summary>
        /// Explorer node that stands for a document.
        /// </summary>
        Document,
        /// <summary>
        /// The name NodeSorter uses for a document node.
        /// </summary>
        File = Document,
        /// <summary>
        /// Explorer node that stands for a folder.
        /// </summary>
        Folder
    }
}
