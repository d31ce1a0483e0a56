Imports System.Reflection
Imports System.Runtime.InteropServices

' Les informations générales relatives à un assembly dépendent de 
' l'ensemble d'attributs suivant. Changez les valeurs de ces attributs pour modifier les informations
' associées à un assembly.

' Vérification des valeurs de l'attribut de l'assembly

<Assembly: AssemblyTitle("LibBrabeTro")> 
<Assembly: AssemblyDescription("Fournit une série de class pour l'accès à des serveur d'images spécifique BrabeTro Bentley")> 
<Assembly: AssemblyCompany("Exemple Auteur")> 
<Assembly: AssemblyProduct("LibBrabeTro")> 
<Assembly: AssemblyCopyright("Copyright © Exemple Auteur 2012")> 
<Assembly: AssemblyTrademark("")> 

<Assembly: ComVisible(False)>

'Si ce projet est exposé à COM, le GUID suivant sert d'ID de bibliothèque de types
<Assembly: Guid("1d613177-fcfa-4028-8abf-7e8906554831")> 

' Les informations de version pour un assembly se composent des quatre valeurs suivantes :
'
'      Version principale
'      Version secondaire 
'      Numéro de build
'      Révision
'
' Vous pouvez spécifier toutes les valeurs ou indiquer les numéros de build et de révision par défaut 
' en utilisant '*'.

<Assembly: AssemblyVersion("0.8.4341.26272")> 
<Assembly: AssemblyFileVersion("0.8.4341.26272")> 
