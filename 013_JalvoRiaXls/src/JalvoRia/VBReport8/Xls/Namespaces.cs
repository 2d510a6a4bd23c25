// Namespaces that files of the report library import with a using directive.
namespace JalvoRia.VBReport8.Common { }
namespace JalvoRia.VBReport8.Data { }
namespace JalvoRia.VBReport8.Function { }
namespace JalvoRia.VBReport8.UserFunction { }
