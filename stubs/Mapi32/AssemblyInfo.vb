' This assembly only carries libmapi32.so (the stand-in mail client, mapi32.c) to the projects that reference it.
<Assembly: Reflection.AssemblyDescription("Carries libmapi32.so, the stand-in mail client behind Simple MAPI")>
