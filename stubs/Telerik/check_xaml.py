# Check of the Telerik stand-in against the project's XAML (a tool, not part of the build).
# Copies each part's Telerik-using XAML into /tmp/tkscratch/<part>/, leaves out the elements and attributes of the parts'
# own CLR namespaces (their libraries may not build yet), adds empty handlers for the events the XAML wires, builds each
# copy with the Visual Basic markup compiler against stubs/Telerik, and prints the errors.
# Build stubs/Telerik/GridView/Telerik.Windows.Controls.GridView.csproj first.  Usage: python3 check_xaml.py [PART ...]
import os,re,sys,glob,shutil,collections
import xml.etree.ElementTree as ET
ROOT='/work/main'; OUT='/tmp/tkscratch'
EVENTS=set('''Click Checked Unchecked SelectionChanged Loaded Unloaded MouseDoubleClick PreviewMouseDoubleClick MouseLeftButtonDown MouseLeftButtonUp
MouseEnter MouseLeave TextChanged KeyDown KeyUp PreviewKeyDown PreviewKeyUp LostFocus GotFocus Executed CanExecute PreviewExecuted PreviewCanExecute Closing Closed
ContentRendered Initialized ValueChanged Sorting LoadOnDemand Selected Unselected PreviewSelectionChanged Opening DropDownClosed DropDownOpened HelpRequested
Expanded Collapsed SizeChanged Activated Deactivated PasswordChanged DataContextChanged IsVisibleChanged PreviewTextInput SelectedDateChanged Drop DragEnter
DragOver DragLeave PreviewMouseDown MouseDown MouseUp PreviewMouseLeftButtonDown PreviewMouseLeftButtonUp MouseRightButtonDown MouseRightButtonUp MouseMove
LostKeyboardFocus GotKeyboardFocus PreviewLostKeyboardFocus PreviewGotKeyboardFocus RowActivated AddingNewDataItem ItemPrepared RequestNavigate Scroll ScrollChanged
ContextMenuOpening ContextMenuClosing SourceUpdated TargetUpdated StateChanged LocationChanged FocusableChanged IsEnabledChanged Error SelectedItemChanged
PreviewMouseWheel MouseWheel PreviewDrop PreviewDragOver PreviewDragEnter Tick Filter Navigated SelectedCellsChanged CellEditEnding RowEditEnding BeginningEdit
LoadingRow AutoGeneratingColumn Completed TextInput Toggled DropDownClosing Opened MouseRightButtonUp PreviewMouseRightButtonDown PreviewMouseRightButtonUp
ToolTipOpening Hover'''.split())
NS_X='http://schemas.microsoft.com/winfx/2006/xaml'
def local_prefixes(src):
    pm=dict(re.findall(r'xmlns:(\w+)="([^"]*)"',src))
    return {p for p,u in pm.items() if u.startswith('clr-namespace:') and 'Telerik' not in u and 'assembly=System' not in u and 'assembly=mscorlib' not in u and 'assembly=WindowsBase' not in u and 'assembly=PresentationFramework' not in u}
def strip(src):
    loc=local_prefixes(src)
    if loc:
        alt='|'.join(map(re.escape,loc))
        # attributes and attribute values naming local types
        src=re.sub(r'\s(?:%s):[\w.]+="[^"]*"'%alt,'',src)
        src=re.sub(r'\s([\w.:]+)="[^"]*\{[^"]*\b(?:%s):[^"]*"'%alt,'',src)
        src=re.sub(r'(?<=\s)(Property|Value|TargetType|DataType|Command)="(?:%s):[^"]*"'%alt,'',src)
        # elements of local namespaces (with their content)
        for _ in range(6):
            src=re.sub(r'<(%s):([\w.]+)\b[^>]*/>'%alt,'',src)
            src=re.sub(r'<(%s):([\w.]+)\b[^>]*>((?:(?!<\1:\2\b).)*?)</\1:\2>'%alt,'',src,flags=re.S)
    return src
def main(parts):
    shutil.rmtree(OUT,ignore_errors=True)
    for part in parts:
        d=os.path.join(OUT,part); os.makedirs(d)
        classes=collections.Counter(); n=0
        for f in sorted(glob.glob(os.path.join(ROOT,part,'**','*.xaml'),recursive=True)):
            if '/obj/' in f or '/bin/' in f: continue
            src=open(f,encoding='utf-8-sig').read()
            if 'telerik' not in src.lower(): continue
            if re.match(r'\s*<(\w+:)?Application\b',re.sub(r'<\?.*?\?>|<!--.*?-->','',src,flags=re.S)): continue
            src=strip(src)
            # scratch-only mends of faults that are the parts' own (reported to their owners), so the rest of the file is checked
            src=src.replace('x:ClassModifier="internal"','x:ClassModifier="Friend"')
            src=re.sub(r'(<(\w+)\.Resources>)(\s*<ResourceDictionary\.MergedDictionaries>.*?)(</\2\.Resources>)',r'\1<ResourceDictionary>\3</ResourceDictionary>\4',src,flags=re.S)
            src=re.sub(r'<VisualStateGroupCollection\s*/>','<x:Null/>',src)
            m=re.search(r'x:Class="([^"]*)"',src)
            handlers=set()
            for a,v in re.findall(r'\s([\w.]+)="([A-Za-z_]\w*)"',src):
                if a.split('.')[-1] in EVENTS: handlers.add(v)
            name=os.path.relpath(f,os.path.join(ROOT,part)).replace('/','_')
            if m:
                cls=m.group(1); classes[cls]+=1
                if classes[cls]>1:
                    cls2=cls+'_%d'%classes[cls]; src=src.replace('x:Class="%s"'%cls,'x:Class="%s"'%cls2); cls=cls2
                ns,_,cn=cls.rpartition('.')
                vb=''
                if ns: vb+='Namespace %s\n'%ns
                vb+='Partial Class %s\n'%cn
                for h in sorted(handlers): vb+='  Sub %s(sender As Object, e As Object)\n  End Sub\n'%h
                vb+='End Class\n'
                if ns: vb+='End Namespace\n'
                open(os.path.join(d,name+'.vb'),'w').write(vb)
            open(os.path.join(d,name),'w',encoding='utf-8').write(src); n+=1
        open(os.path.join(d,'Scratch.vbproj'),'w').write('''<Project Sdk="Microsoft.NET.Sdk">
  <PropertyGroup><TargetFramework>net48</TargetFramework><EnableWindowsTargeting>true</EnableWindowsTargeting><OutputType>Library</OutputType>
  <UseWPF>true</UseWPF><RootNamespace></RootNamespace><AssemblyName>%s</AssemblyName><OptionStrict>Off</OptionStrict></PropertyGroup>
  <ItemGroup><PackageReference Include="Microsoft.NETFramework.ReferenceAssemblies.net48" Version="1.0.3" PrivateAssets="all" />
  <Reference Include="Microsoft.VisualBasic" /><Reference Include="System.Data" /><Reference Include="System.Data.DataSetExtensions" />
  <Reference Include="%s/stubs/Telerik/bin/Debug/Telerik.Windows.Controls.dll" />
  <Reference Include="%s/stubs/Telerik/GridView/bin/Debug/Telerik.Windows.Controls.GridView.dll" /></ItemGroup>
  <ItemGroup><Import Include="System" /><Import Include="System.Windows" /><Import Include="System.Windows.Controls" /></ItemGroup>
</Project>
'''%(part.split('_',1)[-1]+'Scratch',ROOT,ROOT))
if __name__=='__main__':
    import subprocess
    parts=sys.argv[1:] or sorted({os.path.relpath(f,ROOT).split('/')[0] for f in glob.glob(ROOT+'/0*/**/*.xaml',recursive=True)
                                  if 'telerik' in open(f,encoding='utf-8-sig',errors='replace').read().lower()})
    main(parts)
    for part in parts:
        r=subprocess.run(['dotnet','build','-v','q','-nologo','-clp:ErrorsOnly'],cwd=os.path.join(OUT,part),capture_output=True,text=True)
        errors=sorted({l.strip() for l in r.stdout.splitlines() if ': error ' in l})
        print(part,len(errors),'errors')
        for e in errors: print('  '+e)
