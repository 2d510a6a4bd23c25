// The engine's disposable base is 009's DisposableBase, used here under the engine's name.
global using XlsDisposable = JalvoRia.VBReport8.DisposableBase;
