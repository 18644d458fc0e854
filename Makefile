# Builds the program, its Windows DLL stand-ins (stubs/) and its tests, then runs the tests or
# the program under Mono.
NATIVE = $(CURDIR)/stubs/bin
EXE = src/bin/Debug/net48/DalnoZoRadicalSimpsonsHitAndRunI.exe
PACKAGES = $(shell dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
MONO = LD_LIBRARY_PATH=$(NATIVE) LD_PRELOAD=$(NATIVE)/libkernel32.so mono

build:
	mkdir -p $(NATIVE)
	gcc -shared -fPIC -o $(NATIVE)/libkernel32.so stubs/kernel32.c -lpthread
	gcc -shared -fPIC -o $(NATIVE)/libshell32.so stubs/shell32.c -l:libgdiplus.so.0
	cp $(NATIVE)/libshell32.so $(NATIVE)/libUser32.so
	dotnet build tests

# The tests keep their registry settings (Mono keeps them under ~/.mono) in a home folder of
# their own, and run in the runner's own AppDomain: Mono can hang unloading another one. The X
# server runs with -noreset: Windows Forms connects to it twice, and a connection made while it
# resets after its last client has left fails.
test: build
	xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" env HOME=$$(mktemp -d) $(MONO) $(PACKAGES)/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe tests/bin/Debug/net48/InstallVerifier.Tests.dll -noappdomain

start: build
	env $(MONO) $(EXE)

.PHONY: build test start
