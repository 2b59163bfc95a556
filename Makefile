# Builds the stand-in for coredll.dll (stubs/), the three parts and their tests; runs the programs under Mono.
STUB = stubs/bin
DEVICE = LD_LIBRARY_PATH=$(CURDIR)/$(STUB) MONO_IOMAP=all
TESTS = 002_SendToCOM/tests/SendToCOM.Tests.csproj 003_UninstallSerialPenmount/tests/UninstallSerialPenmount.Tests.vbproj

.PHONY: build test sendtocom uninstall example

# Mono looks the library up under each name that a DllImport gives.
$(STUB)/libcoredll.so: stubs/coredll.c
	mkdir -p $(STUB)
	gcc -O2 -Wall -shared -fPIC -o $@ $<
	for name in CoreDLL.DLL CoreDll.DLL coredll.dll; do ln -sf libcoredll.so $(STUB)/$$name; done

build: $(STUB)/libcoredll.so
	for p in 001_LANNOTRA/example/Example.csproj $(TESTS); do dotnet build -nologo -v q $$p || exit 1; done

test: build
	for p in $(TESTS); do $(DEVICE) dotnet test --no-build -nologo $$p || exit 1; done

sendtocom: build
	$(DEVICE) mono 002_SendToCOM/src/bin/Debug/net48/SendToCOM.exe

# The device always has \Temp.
uninstall: build
	mkdir -p /Temp
	$(DEVICE) mono 003_UninstallSerialPenmount/src/bin/Debug/net48/UninstallSerialPenmount.exe

example: build
	mono 001_LANNOTRA/example/bin/Debug/net48/Example.exe
