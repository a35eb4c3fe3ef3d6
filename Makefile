# make test: builds the program, the stand-ins in stubs/ and the tests, then runs the tests (under
# an X display: xvfb-run -a make test). make run: starts the price server stand-in and the program.
BIN = src/bin/Debug/net48
XUNIT = $(HOME)/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe

build:
	dotnet build tests/Tests.vbproj
	gcc -shared -fPIC -Wall -o $(BIN)/libspr_lan_vb.so stubs/spr_lan_vb.c $$(pkg-config --cflags mono-2)
	cp $(BIN)/libspr_lan_vb.so tests/bin/Debug/net48/

test: build
	cd tests/bin/Debug/net48 && mono $(XUNIT) Tests.dll -noappdomain

run: build
	cd stubs/PriceServer/bin/Debug/net48 && mono PriceServer.exe & cd $(BIN) && mono Project1.exe; kill $$!
